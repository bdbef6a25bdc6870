/*
 * Lets a logged-in user pick a branch from LoginDetails.chooseBranchList, sends the choice to the
 * server and hands off to the next window. Saving calls the ChooseBranchSave endpoint
 * synchronously and copies the returned customer fields into the static LoginDetails. It then
 * opens ChooseEdition when a linked customer ID came back, or TestSelection otherwise, both owned
 * by ParentWindow.ParentScreen. The ExitApplication flag decides what closing means. While it is
 * true, a close asks for confirmation and ends the process. Paths that move to another window set
 * it false first, so Close only unhooks the auto-logoff handler. Window size and maximized state
 * are stored in LoginDetails before leaving, and Window_Loaded reads them back.
 */
using System;
using System.ComponentModel;
using System.Net.Http;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using MireRa.Class;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for ChooseBranch.xaml
    /// </summary>
    public partial class ChooseBranch : Window
    {
        /// <summary>
        /// True means a close is the user quitting; false means the window is closing because
        /// another window is taking over.
        /// </summary>
        Boolean ExitApplication = true;

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
           
        }
        /// <summary>
        /// Holds the last parsed save response, or null when the status code was not OK.
        /// </summary>
        JObject responseObject;
        public ChooseBranch()
        {
            InitializeComponent();
            ShowInTaskbar = true;
            // AutoLogOffEvent reads Application.Current.MainWindow, so this window registers
            // itself here.
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            footer.Content = LoginDetails.CopyRight;
            this.Title =  LoginDetails.ApplicationTitle;
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (ExitApplication)
            {
                ErrorInfoWindow exitInfoWindow = new ErrorInfoWindow();
                exitInfoWindow.Owner = this;
                exitInfoWindow.Message = "Are you sure you want to close the application?";
                exitInfoWindow.Header = "Close";
                exitInfoWindow.WindowType = 1;
                exitInfoWindow.ShowDialog();

                // A WindowResult of 1 means the user confirmed; any other result cancels the close
                // and keeps the window open.
                if (exitInfoWindow.WindowResult == 1)
                    Environment.Exit(0);
                else
                    e.Cancel = true;
            }
            else
            {
                // Removes the handler added in InitializeAutoLogoffFeature, so a closed window no
                // longer reacts to auto-logoff.
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs on Loaded, when the window handle exists, because the hook setup needs that
            // handle.
            InitializeAutoLogoffFeature();

            // A MaximizeWindow of 1 restores the maximized state; otherwise the last saved height
            // and width are applied.
            if (LoginDetails.MaximizeWindow == 1)
            {
                WindowState = WindowState.Maximized;
            }
            else
            {
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;
            }

            ExitApplication = true;

            // With an empty branch list the combo stays empty, so SelectionChanged never fires and
            // Save stays disabled.
            cmbChooseBranch.Items.Clear();
            if (LoginDetails.chooseBranchList.Count != 0)
            {
                cmbChooseBranch.ItemsSource = LoginDetails.chooseBranchList;
                cmbChooseBranch.DisplayMemberPath = "Text";
                cmbChooseBranch.SelectedValuePath = "Value";
                cmbChooseBranch.Items.Refresh();
            }

            // Only cmbChooseBranch_SelectionChanged enables Save, so the save handler, which calls
            // SelectedValue.ToString(), runs after the user has picked an entry.
            btnChooseBranchSave.IsEnabled = false;
        }

        private void btnChooseBranchSave_Click(object sender, RoutedEventArgs e)
        {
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
            // Set false before the request so the Close at the end does not prompt; the failure
            // path sets it back to true.
            ExitApplication = false;


            HttpClient httpClient = new HttpClient();
            var response = new HttpResponseMessage();

            httpClient.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            // The call blocks the UI thread through .Result; both query values pass through
            // UrlEncode, and the authorization header comes from Common.GetAuthHeader.
            response = httpClient.GetAsync(LoginDetails.APIBaseURL + "/api/app/ChooseBranchSave?customerLoginID=" + UrlEncode(LoginDetails.CustomerLoginID) + "&customerID=" + UrlEncode(cmbChooseBranch.SelectedValue.ToString())).Result;
            string result = response.Content.ReadAsStringAsync().Result;
            responseObject = response.StatusCode == System.Net.HttpStatusCode.OK ? JsonConvert.DeserializeObject<JObject>(result) : null;
            // A non-OK status, a missing "customer" property or a non-object value all leave
            // customer null and lead to the error dialog.
            JObject customer = responseObject?["customer"] as JObject;
            if (customer == null)
            {
                // Restored so that closing this window after the error asks for confirmation
                // again.
                ExitApplication = true;
                ErrorInfoWindow errorWindow = new ErrorInfoWindow();
                errorWindow.Owner = this;
                errorWindow.Header = "Error";
                errorWindow.Message = "Something went wrong. Please try again after some time.";
                errorWindow.WindowType = 0;
                errorWindow.ShowDialog();
                return;
            }
            string CustomerID = cmbChooseBranch.SelectedValue.ToString();
            // Convert.ToString turns a missing field (GetValue returns null) into "", so missing
            // names give " "; the Convert.ToInt32 and ToBoolean calls below turn missing fields
            // into 0 and false.
            string CustomerName = Convert.ToString(customer.GetValue("FirstName")) + " "
                                                         + Convert.ToString(customer.GetValue("LastName"));
            string LinkedCustomerID = Convert.ToString(customer.GetValue("LinkedCustomerID"));
            int RoleID = Convert.ToInt32(customer.GetValue("RoleID"));
            int LinkedRoleID = Convert.ToInt32(customer.GetValue("LinkedRoleID"));
            string CompanyName = Convert.ToString(customer.GetValue("CompanyName"));
            int ParentCompany = Convert.ToInt32(customer.GetValue("ParentCompany"));
            int LinkedParentCompany = Convert.ToInt32(customer.GetValue("LinkedParentCompany"));

            bool IsLinkedMembershipExpired = Convert.ToBoolean(customer.GetValue("IsLinkedMembershipExpired"));
            int RestrictVPODDeviceUpload = Convert.ToInt32(customer.GetValue("RestrictVPODDeviceUpload"));
            int LinkedRestrictVPODDeviceUpload = Convert.ToInt32(customer.GetValue("LinkedRestrictVPODDeviceUpload"));

           
            LoginDetails.CustomerID = CustomerID;
            // Order matters: the previous CustomerName is kept as CustomerLoginName before it is
            // overwritten with the branch customer's name.
            LoginDetails.CustomerLoginName = LoginDetails.CustomerName;
            LoginDetails.CustomerName = CustomerName;
            LoginDetails.LinkedCustomerID = LinkedCustomerID;
            LoginDetails.RoleID = RoleID;
            LoginDetails.LinkedRoleID = LinkedRoleID;
            LoginDetails.CompanyName = CompanyName;
            LoginDetails.ParentCompany = ParentCompany;
            LoginDetails.LinkedParentCompany = LinkedParentCompany;
            LoginDetails.IsLinkedMemberShipExpired = IsLinkedMembershipExpired;
            LoginDetails.RestrictVPODDeviceUpload = RestrictVPODDeviceUpload;
            LoginDetails.LinkedRestrictVPODDeviceUpload = LinkedRestrictVPODDeviceUpload;

          
            // A missing LinkedCustomerID arrives as "", which takes the TestSelection path.
            if (!string.IsNullOrEmpty(LinkedCustomerID))
            {
                ChooseEdition window = new ChooseEdition(); 
                window.Owner = ParentWindow.ParentScreen;
                window.Show();
            }
            else
            {
                // CurrentCustomerID and CurrentRoleID are set here only on the path without a
                // linked customer.
                LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                TestSelection window = new TestSelection();
                window.Owner = ParentWindow.ParentScreen;
                window.Show();
            }

            // Hidden and closed with ExitApplication false, so Window_Closing only unsubscribes
            // from auto-logoff.
            this.Visibility = Visibility.Hidden;
            Close();
        }


        /// <summary>
        /// Each character in this set becomes % plus its code in two uppercase hex digits, so
        /// "a&amp;b" becomes "a%26b". All other characters, including spaces, pass through
        /// unchanged, and null or empty input returns "".
        /// </summary>
        static readonly string reservedCharacters = "!*'();:@&=+$,/?%#[]";
        public static string UrlEncode(string value)
        {
            if (String.IsNullOrEmpty(value))
                return String.Empty;

            var sb = new StringBuilder();

            foreach (char @char in value)
            {
                if (reservedCharacters.IndexOf(@char) == -1)
                    sb.Append(@char);
                else
                    sb.AppendFormat("%{0:X2}", (int)@char);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Logout asks for confirmation; on confirmation it saves the window geometry and opens a
        /// new Login window before closing this one quietly.
        /// </summary>
        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow exitInfoWindow = new ErrorInfoWindow();
            exitInfoWindow.Owner = this;
            exitInfoWindow.Message = "Are you sure you want to Logout?";
            exitInfoWindow.Header = "Logout";
            exitInfoWindow.WindowType = 1; ;
            exitInfoWindow.ShowDialog();
            if (exitInfoWindow.WindowResult == 1)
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

                Login login = new Login();
                login.Show();
                this.Visibility = Visibility.Hidden;
                Close();
            }
        }

        /// <summary>
        /// Every window message goes to Common.CallBackMethod. The timeout is taken from
        /// LoginDetails.SessionTime, and the handler is subscribed before the timer starts, so the
        /// first expiry is not missed.
        /// </summary>
        private void InitializeAutoLogoffFeature()
        {
            HwndSource source;
            source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            source.AddHook(new HwndSourceHook(Common.CallBackMethod));
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            AutoLogOffHelper.StartAutoLogoffOption();
        }

        private void AutoLogOffEvent()
        {
            LogOffWarning logWarning = new LogOffWarning();
            // The type name is compared as a string; when MainWindow is already a LogOffWarning,
            // the warning is shown without an owner.
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                logWarning.Owner = this;
            logWarning.ShowDialog();

            // A WindowResult of 0 sends the user back to Login; any other result leaves this
            // window open.
            if (logWarning.WindowResult == 0)
            {
                ExitApplication = false;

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

                Login login = new Login();
                login.Show();
                this.Visibility = Visibility.Hidden;
                Close();
            }
        }

        /// <summary>
        /// Any selection change enables Save; nothing disables it again.
        /// </summary>
        private void cmbChooseBranch_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            btnChooseBranchSave.IsEnabled = true;
        }

    }
}
