namespace MireRa.Class
{
    static class ParentWindow
    {
        /// <summary>
        /// The hidden StartUp window that owns every screen; set once when it has loaded.
        /// </summary>
        public static System.Windows.Window ParentScreen;
    }
}
