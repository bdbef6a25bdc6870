/*
 * Lets a logged-in user pick one of two editions, each opening TestSelection with a different
 * choice of role and customer IDs in LoginDetails, or log out back to Login. Every leaving path
 * saves the window's maximized flag or size into LoginDetails, clears ExitApplication, then hides
 * and closes the window. Window_Loaded restores that geometry and subscribes to the static
 * auto-logoff event, which Window_Closing removes on leaving. Any other close asks for
 * confirmation and ends the process.
 */
namespace MireRa
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Navigation;
    using System.Windows.Interop;
    using MireRa.Class;
    using System.ComponentModel;
    using System.Media;

    /// <summary>
    /// Interaction logic for ChooseEdition.xaml
    /// </summary>
    public partial class ChooseEdition : Window
    {
        private void Window_SourceInitialized(object sender, EventArgs e)
        { }

        /// <summary>
        /// True until a leaving path runs; while true, Window_Closing treats a close as quitting
        /// the whole application.
        /// </summary>
        bool ExitApplication = true;
        public ChooseEdition()
        {
            InitializeComponent();
            ShowInTaskbar = true;
            // AutoLogOffEvent reads the application's main window before choosing an owner for its
            // warning.
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            footer.Content = LoginDetails.CopyRight;
            Title = LoginDetails.ApplicationTitle;
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // A confirmed prompt (WindowResult 1) ends the process outright; any other answer
            // cancels the close and keeps the window open.
            if (ExitApplication)
            {
                ErrorInfoWindow errInfo = new ErrorInfoWindow();
                errInfo.Owner = this;
                errInfo.Message = "Are you sure you want to close the application?";
                errInfo.Header = "Close";
                errInfo.WindowType = 1;
                errInfo.ShowDialog();
                if (errInfo.WindowResult == 1)
                    System.Environment.Exit(0);
                else e.Cancel = true;
            }

            else
            {
                // Reached only after a leaving path cleared ExitApplication; removing the handler
                // stops the static event from still invoking this window once it is closed.
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }

        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs in Loaded, when the window already has the native handle that the message hook
            // needs.
            InitializeAutoLogoffFeature();
            // Restores the saved geometry: MaximizeWindow 1 maximizes, otherwise the stored height
            // and width apply.
            if (LoginDetails.MaximizeWindow == 1) WindowState = WindowState.Maximized;
            else
            {
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;
            }
            // An expired linked membership disables only the second edition and shows the expiry
            // note and renewal link; the standard button stays usable.
            if (LoginDetails.IsLinkedMemberShipExpired)
            {
                btnOfficePlus.IsEnabled = false;
                expired.Visibility = Visibility.Visible;
                lnkRenewOfficeplusSubscription.Visibility = Visibility.Visible;
            }

        }

        private void btnStandard_Click(object sender, RoutedEventArgs e)
        {
            // Size is stored only when not maximized; Window_Loaded shows how these values are
            // read back.
            if (WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;

            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }

            // Must be cleared before Close below, or Window_Closing would show the exit prompt and
            // could end the process instead of moving on.
            ExitApplication = false;
            // The two edition buttons mirror each other: with RoleID 16 this one uses the linked
            // role and customer IDs and btnOfficePlus_Click uses the user's own; any other RoleID
            // reverses that.
            if (LoginDetails.RoleID == 16)
            {
                LoginDetails.CurrentRoleID = LoginDetails.LinkedRoleID;
                LoginDetails.CurrentCustomerID = LoginDetails.LinkedCustomerID;
            }
            else
            {
                LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
            }
            TestSelection StandardScreen = new TestSelection();
            StandardScreen.Owner = Class.ParentWindow.ParentScreen;
            StandardScreen.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        private void btnOfficePlus_Click(object sender, RoutedEventArgs e)
        {
            if (WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;

            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }

            ExitApplication = false;
            if (LoginDetails.RoleID == 16)
            {
                LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
            }
            else
            {
                LoginDetails.CurrentRoleID = LoginDetails.LinkedRoleID;
                LoginDetails.CurrentCustomerID = LoginDetails.LinkedCustomerID;
            }
            TestSelection StandardScreen = new TestSelection();
            StandardScreen.Owner = Class.ParentWindow.ParentScreen;
            StandardScreen.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow errInfo = new ErrorInfoWindow();
            errInfo.Owner = this;
            errInfo.Message = "Are you sure you want to Logout?";
            errInfo.Header = "Logout";
            errInfo.WindowType = 1;
            errInfo.ShowDialog();

            // Only a confirmed logout saves the geometry and opens Login; declining leaves this
            // window as it was.
            if (errInfo.WindowResult == 1)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;

                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                Login login = new Login();
                login.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        private void InitializeAutoLogoffFeature()
        {
            // Routes this window's native messages to Common.CallBackMethod.
            HwndSource source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            source.AddHook(Common.CallBackMethod);
            // The timeout is set before subscribing and starting, so the helper starts with the
            // session time from LoginDetails.
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            AutoLogOffHelper.StartAutoLogoffOption();
        }

        private void AutoLogOffEvent()
        {
            LogOffWarning logOffWarning = new LogOffWarning();
            // The warning gets this window as owner unless the main window's string form equals
            // the LogOffWarning type name.
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                logOffWarning.Owner = this;
            logOffWarning.ShowDialog();
            // A WindowResult of 0 logs off the same way as a confirmed logout; any other result
            // keeps the session on this window.
            if (logOffWarning.WindowResult == 0)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;

                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                Login login = new Login();
                login.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Ignores e.Uri and opens a fixed address through the shell.
            System.Diagnostics.Process.Start("http://forms.example/renew-subscription");
        }
    }
}
