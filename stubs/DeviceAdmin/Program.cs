// Stand-in for DeviceAdmin.exe, the oximeter's own admin utility, which can't be had here. The
// client's Menu starts it with a device number; it shows that number in one window, which stays
// open until the user closes it, and does nothing else.
using System;
using System.Drawing;
using System.Windows.Forms;

internal static class Program
{
    [STAThread]
    private static void Main(string[] args)
    {
        string device = args.Length > 0 ? args[0] : "(none)";
        var window = new Form { Text = "Device Admin", Width = 320, Height = 120 };
        window.Controls.Add(new Label { Text = "Device " + device, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        Application.Run(window);
    }
}
