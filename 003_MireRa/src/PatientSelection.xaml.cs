/*
 * Lists the current customer's patients and starts work on one of them. A BackgroundWorker fetches
 * the PatientSelection answer as a DataSet and binds its first table to the grid, and a successful
 * hold dialog reloads the grid by running the same worker again. Upload copies the selected row
 * into PatientDetails and replaces this window with DeviceSelection, while Logout and the
 * auto-logoff warning replace it with Login. Each such hand-off clears ExitApplication and saves
 * the window size before Close, so Window_Closing only unsubscribes from the idle event instead of
 * asking to quit.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Net.Http;
using System.Windows;
using System.Windows.Interop;
using MireRa.Class;
using Newtonsoft.Json;

namespace MireRa
{
    /// <summary>
    /// The current customer's patients. Upload takes the selected reading into the upload wizard,
    /// which starts at DeviceSelection; the hold buttons open the hold dialogs for it.
    /// </summary>
    public partial class PatientSelection : Window
    {
        /// <summary>
        /// True means a close comes from the user and needs confirming. Navigation sets it false
        /// first so Window_Closing only unsubscribes.
        /// </summary>
        bool ExitApplication = true;
        /// <summary>
        /// One worker serves the first load and every reload after a hold dialog. RunWorkerAsync
        /// throws InvalidOperationException if the worker is still busy.
        /// </summary>
        BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        /// <summary>
        /// Written by DoWork on the worker thread and read on the UI thread in RunWorkerCompleted,
        /// which runs only after DoWork has ended.
        /// </summary>
        DataTable dtPatients;

        public PatientSelection()
        {
            InitializeComponent();
            this.ShowInTaskbar = true;
            // This screen becomes the main window; AutoLogOffEvent reads it to pick the warning's
            // owner.
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            footer.Content = LoginDetails.CopyRight;
            this.Title = LoginDetails.ApplicationTitle;
            backgroundWorker1.DoWork += backgroundWorker1_DoWork;
            backgroundWorker1.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // This runs on Loaded rather than in the constructor because the hook needs the
            // window's handle, which exists only once the window has been shown.
            InitializeAutoLogoffFeature();
            // Takes over the previous screen's size: for example, a screen left at 1024 by 768 in
            // normal state opens this one at 1024 by 768.
            if (LoginDetails.MaximizeWindow == 1)
                this.WindowState = WindowState.Maximized;
            else
            {
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;
            }
            backgroundWorker1.RunWorkerAsync();
        }

        /// <summary>
        /// Runs off the UI thread. Any exception here, whether from the request or from parsing,
        /// reaches RunWorkerCompleted as e.Error. Only the first table of the answer is kept.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            HttpClient client = new HttpClient();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            // .Result blocks this worker thread, not the UI, until the answer arrives.
            HttpResponseMessage response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/PatientSelection?customerID=" + LoginDetails.CurrentCustomerID).Result;
            string responseData = response.Content.ReadAsStringAsync().Result;
            dtPatients = JsonConvert.DeserializeObject<DataSet>(responseData).Tables[0];
        }

        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // On failure the grid keeps whatever it showed before, and the cause is written only
            // to the log.
            if (e.Error != null)
            {
                Common.LogActivity(e.Error.Message);
                ShowError("The patient list could not be loaded. Please try again after some time.");
                return;
            }
            // Binding the DefaultView makes the grid's items DataRowView objects, which
            // SelectedPatient depends on.
            dtGVW_Patients.ItemsSource = dtPatients.DefaultView;
        }

        private void ShowError(string message)
        {
            lblError.Content = message;
            lblError.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// The selected patient's row, or null after telling the user to select one.
        /// </summary>
        private DataRow SelectedPatient()
        {
            // The as cast gives null both when nothing is selected and when the item is not a
            // DataRowView.
            DataRowView selected = dtGVW_Patients.SelectedItem as DataRowView;
            if (selected == null)
            {
                ShowError("Please select a patient.");
                return null;
            }
            // A valid selection clears any error shown earlier.
            lblError.Visibility = Visibility.Hidden;
            return selected.Row;
        }

        private static int? ToNullableInt(object value)
        {
            // For example, DBNull gives null, 3 gives 3 and "2" gives 2. A value that cannot be
            // converted to Int32 throws.
            return value == DBNull.Value ? (int?)null : Convert.ToInt32(value);
        }

        private void btnUpload_Click(object sender, RoutedEventArgs e)
        {
            DataRow row = SelectedPatient();
            if (row == null)
                return;
            // Every column named here must exist in the API's table, or the indexer throws
            // ArgumentException.
            PatientDetails.ReadingID = Convert.ToString(row["ReadingID"]);
            PatientDetails.Patient_Name = Convert.ToString(row["Patient_Name"]);
            // RoleID, MinimumPOXSessionUploadDurationInSeconds and MultiNightVO2 must not be null,
            // because Convert.ToInt32 of DBNull throws InvalidCastException. The string columns
            // read as "" when null, since Convert.ToString of DBNull gives an empty string.
            PatientDetails.RoleID = Convert.ToInt32(row["RoleID"]);
            PatientDetails.hdnDeviceSerialNumber = Convert.ToString(row["hdnDeviceSerialNumber"]);
            PatientDetails.MinimumPOXSessionUploadDurationInSeconds = Convert.ToInt32(row["MinimumPOXSessionUploadDurationInSeconds"]);
            PatientDetails.MultiNightVO2 = Convert.ToInt32(row["MultiNightVO2"]);
            PatientDetails.TestCondition = ToNullableInt(row["TestCondition"]);
            PatientDetails.TestConditionDesc = Convert.ToString(row["TestConditionDesc"]);
            PatientDetails.O2FlowRate = ToNullableInt(row["O2FlowRate"]);
            PatientDetails.O2FlowRateDesc = Convert.ToString(row["O2FlowRateDesc"]);
            PatientDetails.OtherO2FlowRate = Convert.ToString(row["OtherO2FlowRate"]);
            PatientDetails.TestConditionSecondNight = ToNullableInt(row["TestConditionSecondNight"]);
            PatientDetails.TestConditionSecondNightDesc = Convert.ToString(row["TestConditionSecondNightDesc"]);
            PatientDetails.O2FlowRateSecondNight = ToNullableInt(row["O2FlowRateSecondNight"]);
            PatientDetails.O2FlowRateSecondNightDesc = Convert.ToString(row["O2FlowRateSecondNightDesc"]);
            PatientDetails.OtherO2FlowRateSecondNight = Convert.ToString(row["OtherO2FlowRateSecondNight"]);
            // A new reading starts with no device and no accepted terms.
            PatientDetails.DeviceID = "";
            PatientDetails.DeviceName = "";
            PatientDetails.DeviceSerialNumber = "";
            PatientDetails.Initials = "";

            // The order matters here. Clearing ExitApplication before Close keeps Window_Closing
            // from asking to quit, and the size is saved while this window still has it.
            ExitApplication = false;
            KeepWindowSize();
            DeviceSelection deviceSelection = new DeviceSelection();
            // The next screen is owned by the hidden StartUp window, not by this window, which is
            // about to close.
            deviceSelection.Owner = ParentWindow.ParentScreen;
            deviceSelection.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        private void btnPlaceOnHold_Click(object sender, RoutedEventArgs e)
        {
            DataRow row = SelectedPatient();
            if (row == null)
                return;
            // The dialog is modal and owned by this screen. HoldSuccess is read after it closes,
            // and only a successful hold triggers a reload.
            PlaceOrderOnHold placeOrderOnHold = new PlaceOrderOnHold();
            placeOrderOnHold.Owner = this;
            placeOrderOnHold.ReadingID = Convert.ToString(row["ReadingID"]);
            placeOrderOnHold.ShowDialog();
            if (placeOrderOnHold.HoldSuccess)
                backgroundWorker1.RunWorkerAsync();
        }

        private void btnReleaseFromHold_Click(object sender, RoutedEventArgs e)
        {
            DataRow row = SelectedPatient();
            if (row == null)
                return;
            ReleaseOrderFromHold releaseOrderFromHold = new ReleaseOrderFromHold();
            releaseOrderFromHold.Owner = this;
            releaseOrderFromHold.ReadingID = Convert.ToString(row["ReadingID"]);
            releaseOrderFromHold.ShowDialog();
            if (releaseOrderFromHold.HoldSuccess)
                backgroundWorker1.RunWorkerAsync();
        }

        /// <summary>
        /// The next screen reads these values; when maximized only the flag is stored.
        /// </summary>
        private void KeepWindowSize()
        {
            // For example, a normal window at 768 by 1024 stores 0, 768 and 1024. A maximized one
            // stores 1 and leaves the earlier height and width in place for later restores.
            if (this.WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
        }

        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow alert = new ErrorInfoWindow();
            alert.Owner = this;
            alert.Message = "Are you sure you want to Logout?";
            alert.Header = "Logout";
            alert.WindowType = 1;
            alert.ShowDialog();
            // Only WindowResult 1 logs out. Any other answer leaves this screen as it is.
            if (alert.WindowResult == 1)
            {
                ExitApplication = false;
                KeepWindowSize();
                Login loginScreen = new Login();
                loginScreen.Owner = ParentWindow.ParentScreen;
                loginScreen.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Confirmed close ends the process; declining cancels the close.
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
                // Each screen adds its own handler on load. Removing it here stops a closed screen
                // from showing the warning when the idle time runs out.
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }

        private void InitializeAutoLogoffFeature()
        {
            HwndSource headerSource = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            // Every message for this window passes through Common.CallBackMethod, which restarts
            // the idle clock on keyboard and mouse input.
            headerSource.AddHook(new HwndSourceHook(Common.CallBackMethod));
            // SessionTime is in minutes; for example, 15 gives a 15-minute clock.
            // StartAutoLogoffOption restarts the clock from zero even if an earlier screen left it
            // running.
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            AutoLogOffHelper.StartAutoLogoffOption();
        }

        private void AutoLogOffEvent()
        {
            LogOffWarning wnd = new LogOffWarning();
            // Compares the main window's string form with the LogOffWarning type name. Only when
            // they differ does this screen become the warning's owner.
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                wnd.Owner = this;
            wnd.ShowDialog();
            // Result 0 logs off to the login screen, keeping the window size; any other result
            // stays here.
            if (wnd.WindowResult == 0)
            {
                // This is the same hand-off as logout: the flag is cleared and the size saved
                // before Close.
                ExitApplication = false;
                KeepWindowSize();
                Login loginScreen = new Login();
                loginScreen.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }
    }
}
