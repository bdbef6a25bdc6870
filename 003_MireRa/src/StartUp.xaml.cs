/*
 * Starts minimized and acts as the owner for the app's other windows. On load it stores itself in
 * ParentWindow.ParentScreen and opens the Login window owned by it. It then removes its own system
 * menu through user32 and reads the running assembly's file version, catching and ignoring any
 * exception from those steps.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using MireRa.Class;

namespace MireRa 
{
    public partial class StartUp : Window
    {
        private const int GWL_STYLE = -16;
        private const int WS_SYSMENU = 0x80000;

        [DllImport("user32.dll", SetLastError = true)]
        private static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        private static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

        public StartUp()
        {
            InitializeComponent();
            this.WindowState = WindowState.Minimized;
            }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ParentWindow.ParentScreen = this;
            Login loginScreen = new Login();
            loginScreen.Owner = ParentWindow.ParentScreen;
            loginScreen.Show();
            try
            {
                var hwnd = new WindowInteropHelper(this).Handle;
                // Reads the current style, clears only the WS_SYSMENU bit with AND NOT, and writes
                // it back, so every other style bit stays as it was.
                SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE) & ~WS_SYSMENU);
                var assembly = System.Reflection.Assembly.GetExecutingAssembly();
                System.Diagnostics.FileVersionInfo fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location);
                string version = fileVersionInfo.FileVersion;
            }
            catch (Exception ex)
            {
            }
        }
    }
}
