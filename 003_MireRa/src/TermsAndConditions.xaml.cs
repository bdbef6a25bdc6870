/*
 * Terms-and-conditions step of the oximetry upload wizard: the user must tick accept and enter
 * initials and a device serial number before Next moves on. Values pass between screens through
 * the static LoginDetails and PatientDetails, which fill the labels, fields and window size here.
 * Next, Previous, Logout and auto-logoff write the window's maximized state or size back before
 * opening another window. The ExitApplication flag decides whether a close quits the app after
 * confirmation or only removes the auto-logoff subscription made on load.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Interop;
using MireRa.Class;

namespace MireRa
{
    public partial class TermsAndConditions : Window
    {
        /// <summary>
        /// Stays true until a handler navigates away; Window_Closing reads it to choose between the
        /// quit prompt and simply unsubscribing from auto-logoff.
        /// </summary>
        bool ExitApplication = true;
        /// <summary>
        /// Also makes this window the application's main window, which AutoLogOffEvent checks when
        /// choosing the warning's owner.
        /// </summary>
        public TermsAndConditions()
        {
            InitializeComponent();
            this.ShowInTaskbar = true;
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            // Admin, Staff and OxiWiseAdmin logins see no edition label; any other role gets one
            // chosen from PatientDetails.RoleID.
            if ((LoginDetails.CurrentRoleID == (int)Role.Admin || LoginDetails.CurrentRoleID == (int)Role.Staff) || LoginDetails.CurrentRoleID == (int)Role.OxiWiseAdmin)
            {
                EditionName.Visibility = Visibility.Hidden;
            }
            else
            {
                if (PatientDetails.RoleID == 16)
                {
                    EditionName.Content = "Office Plus Edition";
                }
                else
                {
                    EditionName.Content = "Standard Edition";
                }
            }
            footer.Content = LoginDetails.CopyRight;
            lblAcceptWarning.Visibility = lablInialsWarning.Visibility = lblSerailNumbersWarning.Visibility = Visibility.Hidden;
            this.Title = LoginDetails.ApplicationTitle;
            patientReadingID.Content = PatientDetails.ReadingID;
            patientName.Content = PatientDetails.Patient_Name;
           }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Runs once the window handle exists, which InitializeAutoLogoffFeature needs for its
        /// message hook. It then restores the size saved by the previous screen and prefills the
        /// fields from PatientDetails.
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
            txtDeviceSerialNumber.Text = PatientDetails.DeviceSerialNumber;
            txtInitials.Text = PatientDetails.Initials;
            // A serial number already in PatientDetails marks the terms as accepted; btnNext
            // stores the trimmed serial there when it moves on.
            if (PatientDetails.DeviceSerialNumber != "")
            {
                rdbAccept.IsChecked = true;
            }
            EnableDisableNextButton();
        }

        /// <summary>
        /// Re-runs the same validation that sets the button colour. It moves on only when all three
        /// inputs are present and, for a patient login with a recorded shipping serial, the typed
        /// serial matches that serial.
        /// </summary>
        private void btnNext_Click(object sender, RoutedEventArgs e)
        {

            if (EnableDisableNextButton())
            {
                if (!string.IsNullOrEmpty(PatientDetails.hdnDeviceSerialNumber)  && LoginDetails.RoleID == (int)Role.Patient)
                {
                    // Ignores case and the spaces around the typed value. A recorded "SN12"
                    // matches a typed " sn12 ", while "SN13" shows the warning and stays on this
                    // screen.
                    if (PatientDetails.hdnDeviceSerialNumber.ToLower() != txtDeviceSerialNumber.Text.Trim().ToLower())
                    {
                        ErrorInfoWindow alert = new ErrorInfoWindow();
                        alert.Owner = this;
                        alert.Header = "Warning";
                        alert.Message = "The Device Serial Number entered does not match with the serial number " + PatientDetails.hdnDeviceSerialNumber + " that was used at the time of shipping the device to the patient for Reading ID " + PatientDetails.ReadingID + ".";
                        alert.WindowType = 2;
                        alert.ShowDialog();
                        return;
                    }
                }
                // Saves the maximized flag or the current size in LoginDetails so the next screen
                // can reuse it.
                if (this.WindowState == WindowState.Maximized)
                {
                    LoginDetails.MaximizeWindow = 1;
                }
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                // Must be cleared before Close so Window_Closing does not ask to quit the
                // application.
                ExitApplication = false;

                PatientDetails.DeviceSerialNumber = txtDeviceSerialNumber.Text.Trim();
                PatientDetails.Initials = txtInitials.Text.Trim();

                OximeterResultsUpload OximeterResultsUpload = new OximeterResultsUpload();
                // The new window is owned by the StartUp window, not by this one, so closing this
                // window does not close it too.
                OximeterResultsUpload.Owner = ParentWindow.ParentScreen;
                OximeterResultsUpload.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
            else
            {
                // Shows a warning for each missing input; each one is hidden again by the matching
                // change handler.
                if (rdbAccept.IsChecked == false)
                {
                    lblAcceptWarning.Visibility = Visibility.Visible;
                }
                if (txtInitials.Text.Trim() == "")
                {
                    lablInialsWarning.Visibility = Visibility.Visible;
                }
                if (txtDeviceSerialNumber.Text.Trim() == "")
                {
                    lblSerailNumbersWarning.Visibility = Visibility.Visible;
                }
            }
        }

        private void btnPrev_Click(object sender, RoutedEventArgs e)
        {
            if (this.WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            ExitApplication = false;
            DeviceSelection Step2 = new DeviceSelection();
            Step2.Owner = ParentWindow.ParentScreen;
            Step2.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        /// <summary>
        /// Returns true only when accept is ticked and both trimmed text boxes are non-empty, and
        /// then paints Next in the active colour. Otherwise it paints Next grey and returns false,
        /// so text made only of spaces counts as empty.
        /// </summary>
        private bool EnableDisableNextButton()
        {
            if(rdbAccept.IsChecked == true && txtInitials.Text.Trim() != "" && txtDeviceSerialNumber.Text.Trim() != "")
            {
                btnNext.IsEnabled = true;
                btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                return true;
            }
            else
            {
                btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FFC1C1C1");
                return false;
            }
        }

        /// <summary>
        /// A close that no navigation prepared asks for confirmation. A WindowResult of 1 ends the
        /// whole process with Environment.Exit, and any other value cancels the close.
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
                // Removes this window's handler from the static event so a closed window is not
                // called on timeout. A new delegate over the same method matches the one added on
                // load.
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }

        /// <summary>
        /// Each input's change handler re-evaluates Next and hides only its own warning.
        /// </summary>
        private void chkAccept_Checked(object sender, RoutedEventArgs e)
        {
            EnableDisableNextButton();
            lblAcceptWarning.Visibility = Visibility.Hidden;
        }

        private void txtInitials_TextChanged(object sender, TextChangedEventArgs e)
        {
            EnableDisableNextButton();
            lablInialsWarning.Visibility = Visibility.Hidden;
        }

        private void txtDeviceSerialNumber_TextChanged(object sender, TextChangedEventArgs e)
        {
            EnableDisableNextButton();
            lblSerailNumbersWarning.Visibility = Visibility.Hidden;
        }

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
        /// Returns to the patient list after confirmation; unlike the other navigation paths, it
        /// does not save the window size or state.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow alert = new ErrorInfoWindow();
            alert.Owner = this;
            alert.Message = "Are you sure you want to cancel out of the Overnight Oximetry upload wizard for " + PatientDetails.Patient_Name + " and return back to the patient list?";
            alert.Header = "CANCEL";
            alert.WindowType = 1;
            alert.ShowDialog();
            if (alert.WindowResult == 1)
            {
                ExitApplication = false;
                PatientSelection loginScreen = new PatientSelection();
                loginScreen.Owner = ParentWindow.ParentScreen;
                loginScreen.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        /// <summary>
        /// Hooks the window's messages with Common.CallBackMethod, then starts AutoLogOffHelper
        /// with LoginDetails.SessionTime. It needs the window handle, so it is called from
        /// Window_Loaded and not from the constructor.
        /// </summary>
        private void InitializeAutoLogoffFeature()
        {
            HwndSource headerSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            headerSource.AddHook(new HwndSourceHook(Common.CallBackMethod));
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime; AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent); AutoLogOffHelper.StartAutoLogoffOption();
        }
        /// <summary>
        /// Shows the log-off warning modally. A WindowResult of 0 saves the window state and opens
        /// a new Login window without an owner; any other result leaves this screen open.
        /// </summary>
        private void AutoLogOffEvent()
        {
            LogOffWarning wnd = new LogOffWarning();
            // The warning is owned by this window only when the application's main window does not
            // render as that warning type's name.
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
