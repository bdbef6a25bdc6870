/*
 * Test selection screen that restores the window size stored in LoginDetails. Its POX button saves
 * the current state and opens the Menu window owned by ParentWindow.ParentScreen. Logout,
 * auto-logoff and closing follow the same pattern as the terms screen. ExitApplication decides
 * whether a close quits the process after confirmation or only detaches the auto-logoff handler.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.ComponentModel;
using System.Windows.Interop;
using MireRa.Class;
namespace MireRa
{
    public partial class TestSelection : Window
    {
        /// <summary>
        /// Stays true unless a handler navigates away; Window_Closing reads it.
        /// </summary>
        bool ExitApplication = true;
        public TestSelection()
        {
            InitializeComponent();
            this.ShowInTaskbar = true;
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            footer.Content = LoginDetails.CopyRight;
            this.Title = LoginDetails.ApplicationTitle;
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Auto-logoff setup needs the window handle, so it runs here, before the maximized state
        /// or the saved height and width are restored.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            InitializeAutoLogoffFeature();
            if (LoginDetails.MaximizeWindow == 1)
                this.WindowState = WindowState.Maximized;
            else
            {
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;
            }
        }
        /// <summary>
        /// Clears ExitApplication first so the Close below skips the quit prompt, then saves the
        /// maximized flag or current size into LoginDetails.
        /// </summary>
        private void btnPOX_Click_1(object sender, RoutedEventArgs e)
        {
            ExitApplication = false;
            if (this.WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            Menu step2 = new Menu();
            step2.Owner = ParentWindow.ParentScreen;
            step2.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }        

        /// <summary>
        /// Only a WindowResult of 1 logs out. The window state is then saved and a new Login window
        /// opens under ParentWindow.ParentScreen.
        /// </summary>
        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow alert = new ErrorInfoWindow();
            alert.Owner = this;
            alert.Message = "Are you sure you want to Logout?";
            alert.Header = "Logout";
            alert.WindowType = 1;
            alert.ShowDialog();
            if (alert.WindowResult == 1)
            {
                ExitApplication = false;
                if (this.WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                Login loginScreen = new Login();
                loginScreen.Owner = ParentWindow.ParentScreen;
                loginScreen.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }
        /// <summary>
        /// Without earlier navigation, closing asks for confirmation and either ends the process or
        /// cancels the close. After navigation, it removes this window's handler from the static
        /// ForceAutoLogOffEvent.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (ExitApplication)
            {
                ErrorInfoWindow alert = new ErrorInfoWindow();
                alert.Owner = this;
                alert.Message = "Are you sure you want to close the application?";
                alert.Header = "Close";
                alert.WindowType = 1;
                alert.ShowDialog();
                if (alert.WindowResult == 1)
                    System.Environment.Exit(0);
                else
                    e.Cancel = true;
            }
            else
            {
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }
        /// <summary>
        /// Adds Common.CallBackMethod as a message hook on this window. It then sets the logoff
        /// time from LoginDetails.SessionTime, subscribes AutoLogOffEvent and starts
        /// AutoLogOffHelper.
        /// </summary>
        private void InitializeAutoLogoffFeature()
        {
            HwndSource headerSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            headerSource.AddHook(new HwndSourceHook(Common.CallBackMethod));
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime; AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent); AutoLogOffHelper.StartAutoLogoffOption();
        }
        /// <summary>
        /// Modal warning on timeout. A result of 0 saves the window state and opens Login without
        /// an owner; any other result keeps this screen.
        /// </summary>
        private void AutoLogOffEvent()
        {
            LogOffWarning wnd = new LogOffWarning();
            // The owner is set only when the main window's string form differs from the warning
            // type's name.
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                wnd.Owner = this;
            wnd.ShowDialog();
            if (wnd.WindowResult == 0)
            {
                ExitApplication = false;
                if (this.WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                Login loginScreen = new Login();
                loginScreen.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

    }
}
