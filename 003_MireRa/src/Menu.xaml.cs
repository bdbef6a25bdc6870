/*
 * The post-login menu window shows the signed-in customer and company details. From here the user
 * can go on to patient selection, launch the external DeviceAdmin.exe, log out, or be logged off
 * automatically after the session time. Before it hands over to another window, it saves its
 * maximized flag or its size into LoginDetails, and Window_Loaded restores that saved state. The
 * ExitApplication flag decides what closing means: either asking to end the whole process, or just
 * detaching from the auto-log-off event.
 */
using System;
using MireRa.Class;
using System.Windows;
using System.Windows.Interop;
using System.ComponentModel;
using System.Diagnostics;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for Menu.xaml
    /// </summary>
    public partial class Menu : Window
    {
        /// <summary>
        /// Starts true so that closing with the window's close box asks for confirmation. Every
        /// navigation path sets it to false before calling Close.
        /// </summary>
        private bool ExitApplication = true;

        public Menu()
        {
            InitializeComponent();

            this.ShowInTaskbar = true;
            // Makes this window the application's main window, which AutoLogOffEvent later
            // inspects when choosing a dialog owner.
            Application.Current.MainWindow = this;

            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            this.Title = LoginDetails.ApplicationTitle;
            footer.Content = LoginDetails.CopyRight;
       }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }
        
        private void btnStandard_Click(object sender, RoutedEventArgs e)
        {
            // When maximized, only the flag is saved and the old size is kept. The size is
            // captured only for a normal window so the next window can reopen at the same
            // dimensions.
            if (WindowState == System.Windows.WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = ActualHeight;
                LoginDetails.WindowWidth = ActualWidth;
            }            
            // Cleared before Close so Window_Closing takes the detach branch instead of prompting
            // and exiting.
            ExitApplication = false;
            PatientSelection patSelection = new PatientSelection();
            patSelection.Owner = ParentWindow.ParentScreen;
            patSelection.Show();

            this.Visibility = Visibility.Hidden;
            Close();   
        }

        private void btnOfficePlus_Click(object sender, RoutedEventArgs e)
        {
            Process p = new Process();
            ProcessStartInfo info=new ProcessStartInfo();
            info.CreateNoWindow = false;
            // Resolves the executable next to the application's own binaries and passes the
            // argument "21" unchanged.
            info.FileName = AppDomain.CurrentDomain.BaseDirectory + "\\DeviceAdmin.exe";
            info.Arguments = "21";
            p.StartInfo = info;
            p.Start();
            // Dispose frees only this Process object; the started program keeps running.
            p.Dispose();
           
        }

       
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (ExitApplication)
            {
                
                ErrorInfoWindow info = new ErrorInfoWindow();
                info.Owner = this;
                info.Message = "Are you sure you want to close the application?";
                info.Header = "Close";
                info.WindowType = 1;
                info.ShowDialog();

                // A WindowResult of 1 means confirmed, and Environment.Exit ends the process at
                // once. Any other result cancels the close and keeps the menu open.
                if (info.WindowResult == 1)
                {
                    Environment.Exit(0);
                }

                else
                    e.Cancel = true;
            }
            else
            {
                // The event is reached through the AutoLogOffHelper type, so without this removal
                // a closed menu would still receive log-off callbacks.
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }

        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow info = new ErrorInfoWindow();
            info.Owner = this;
            info.Message = "Are you sure you want to Logout?";
            info.Header = "Logout";
            info.WindowType = 1;
            info.ShowDialog();

            if (info.WindowResult == 1)
            {
                ExitApplication = false;
                if (WindowState == System.Windows.WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = ActualHeight;
                    LoginDetails.WindowWidth = ActualWidth;
                }
                Login Login = new Login();
                Login.Owner = ParentWindow.ParentScreen;
                Login.Show();
                this.Visibility = Visibility.Hidden;
                Close();   
            }

        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs at Loaded rather than in the constructor because hooking messages needs the
            // window's native handle to exist.
            this.InitializeAutoLogoffFeature();
            if (LoginDetails.MaximizeWindow == 1)
                WindowState = System.Windows.WindowState.Maximized;
            else
            {
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;                
            }
        }
        #region Auto Log Off

        private void InitializeAutoLogoffFeature()
        {

            HwndSource hwndSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            // Routes this window's Win32 messages to Common.CallBackMethod.
            hwndSource.AddHook(new HwndSourceHook(Common.CallBackMethod));

            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            // Subscribed before StartAutoLogoffOption so no timeout can fire before the handler is
            // attached.
            AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            AutoLogOffHelper.StartAutoLogoffOption();
        }

        void AutoLogOffEvent()
        {
            MireRa.LogOffWarning warningAlert = new MireRa.LogOffWarning();
            // The warning gets this window as its owner unless the main window's string form
            // equals that type name.
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                warningAlert.Owner = this;
            warningAlert.ShowDialog();

            // A result of 0 means the session ends. The size is saved and Login is opened, this
            // time without an owner, unlike the logout button.
            if (warningAlert.WindowResult == 0)
            {
                ExitApplication = false;
                if (WindowState == System.Windows.WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = ActualHeight;
                    LoginDetails.WindowWidth = ActualWidth;
                }
                Login Login = new Login();
                Login.Show();
                this.Visibility = Visibility.Hidden;
                Close();  
            }
        }
        #endregion
    }
}
