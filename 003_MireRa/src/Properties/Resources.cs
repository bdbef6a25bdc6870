using System.Drawing;

namespace MireRa.Properties
{
    /// <summary>
    /// The pictures the Windows Forms parts show, embedded from this folder.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// Shown while a report is made; a blank placeholder.
        /// </summary>
        internal static Bitmap Waiting
        {
            get { return new Bitmap(typeof(Resources).Assembly.GetManifestResourceStream("MireRa.Properties.Waiting.png")); }
        }
    }
}
