namespace MireRa.Class
{
    /// <summary>
    /// One choice of a combo box, bound through DisplayMemberPath "Text" and SelectedValuePath
    /// "Value".
    /// </summary>
    public class comboBoxSource
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }
}
