// Stand-in for the FontAwesome.WPF icon library, which is not served here. It takes the icon and
// spin settings that the client's screens give it and draws no glyph.
using System.Windows;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")]

namespace FontAwesome.WPF
{
    public enum FontAwesomeIcon
    {
        Spinner,
        FileExcelOutline,
    }

    public class ImageAwesome : FrameworkElement
    {
        public FontAwesomeIcon Icon { get; set; }

        public bool Spin { get; set; }
    }
}
