/*
 * Runs the login window of a WPF desktop client. The user enters credentials or switches to
 * login-code sign-in, and btnLogin_Click copies the credentials into fields and starts
 * backgroundWorker1, which calls the Login API off the UI thread. Its completion handler copies
 * the returned "customer" values into the static LoginDetails. It then either routes at once or
 * first starts backgroundWorker2 to load the device table, whose completion handler does the same
 * routing. Routing opens TestSelection, ChooseBranch or ChooseEdition under
 * ParentWindow.ParentScreen, then hides and closes this window. The static ExitApplication flag
 * decides whether closing the window asks to quit the whole process.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Text;
using System.Net;
using System.IO;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.IO.Packaging;
using MireRa.Class;
using FontAwesome.WPF;
using System.Windows.Documents;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for Login.xaml
    /// </summary>
    public partial class Login : Window
    {
        /// <summary>
        /// Filled by backgroundWorker1_DoWork from a 200 response and read by
        /// backgroundWorker1_RunWorkerCompleted, which expects a "customer" object inside it.
        /// </summary>
        JObject responseObject;
        /// <summary>
        /// Set by the login worker and reset to false in the completion handler when the worker
        /// threw; it picks between the success path and the error dialog.
        /// </summary>
        public bool LogInSuccess = false;
        /// <summary>
        /// While true, Window_Closing asks for confirmation and exits the process. Every path that
        /// moves on to another window sets it to false before calling Close, so those closes
        /// neither prompt nor end the application.
        /// </summary>
        public static bool ExitApplication = true;
        /// <summary>
        /// Runs the login request. Its completion handler may start backgroundWorker2.
        /// </summary>
        BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        /// <summary>
        /// Loads the device table when it isn't already present after a successful login. Its
        /// completion handler then does the routing.
        /// </summary>
        BackgroundWorker backgroundWorker2 = new BackgroundWorker();
        /// <summary>
        /// Copies of the text boxes taken on the UI thread in btnLogin_Click, because the worker
        /// thread can't read WPF controls. ErrorString carries the message from the worker to its
        /// completion handler.
        /// </summary>
        string LoginName, Password, ErrorString;
        /// <summary>
        /// The only characters UrlEncode percent-escapes.
        /// </summary>
        private static readonly string reservedCharacters = "!*'();:@&=+$,/?%#[]";

        /// <summary>
        /// Opens the login-code window straight away when application property 2 is set.
        /// Window_Loaded then hides and closes this window for the same condition. It also clears
        /// the shared login and patient values so nothing from an earlier session survives, wires
        /// both workers, and fills the title and footer texts.
        /// </summary>
        public Login()
        {
            // Application.Current.Properties is keyed here by the integers 0, 1 and 2. The null
            // checks test whether an entry has been stored.
            if (System.Windows.Application.Current.Properties[2] != null)
            {
                LoginViaLoginCode LogIn = new LoginViaLoginCode();
                LogIn.Owner = ParentWindow.ParentScreen;
                LogIn.Show();
            }
            InitializeComponent();
            ShowInTaskbar = true;
            // These resets matter because later routing reads LoginDetails.LinkedCustomerID and
            // the role IDs. A multi-branch login never overwrites LinkedCustomerID, so it keeps
            // this empty value.
            LoginDetails.Login = "";
            LoginDetails.CustomerID = "";
            LoginDetails.LinkedCustomerID = "";
            LoginDetails.CompanyName = "";
            LoginDetails.CustomerName = "";
            LoginDetails.CurrentCustomerID = "";
            LoginDetails.CurrentRoleID = 0;
            LoginDetails.LinkedRoleID = 0;
            LoginDetails.RoleID = 0;
            PatientDetails.ReadingID = "";
            PatientDetails.Patient_Name = "";
            PatientDetails.Patient_DOB = "";
            PatientDetails.Physician_Name = "";
            PatientDetails.DeviceID = "";
            PatientDetails.DeviceName = "";
            PatientDetails.DeviceSerialNumber = "";
            PatientDetails.Initials = "";
            // Makes this window the application's main window while the login is shown.
            Application.Current.MainWindow = this;
            backgroundWorker1.DoWork += backgroundWorker1_DoWork;
            backgroundWorker1.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;
            backgroundWorker2.DoWork += backgroundWorker2_DoWork;
            backgroundWorker2.RunWorkerCompleted += backgroundWorker2_RunWorkerCompleted;
            backgroundWorker2.WorkerSupportsCancellation = true;
            backgroundWorker2.WorkerReportsProgress = true;
            // Title, footer and version text come from static LoginDetails values that must
            // already be set when the window is built.
            Title = LoginDetails.ApplicationTitle;
            footer.Content = LoginDetails.CopyRight;
            footerVersion.Content = "Version " + LoginDetails.APPVersion;
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The loader stays hidden until a login request is started.
            Loader.Visibility = Visibility.Hidden;
            // Properties 0 and 1 hold the login name and password stored by a successful
            // remembered login. When both are present, the form is pre-filled and Remember Me is
            // ticked.
            if (Application.Current.Properties[0] != null && Application.Current.Properties[1] != null)
            {
                txtLoginName.Text = Application.Current.Properties[0].ToString();
                txtPassword.Password = Application.Current.Properties[1].ToString();
                chkRememberMe.IsChecked = true;
            }
            // When property 2 is set, the login-code window was already opened by the constructor.
            // This window is closed without the quit prompt. The method carries on after Close,
            // but the update checks below are skipped on this path.
            if (Application.Current.Properties[2] != null)
            {
                ExitApplication = false;
                this.Visibility = Visibility.Hidden;
                Close();
            }
            // Restores the size saved by the last window that recorded it: maximized when
            // MaximizeWindow is 1, otherwise the saved height and width. The size is only applied
            // when a height other than 0 was stored.
            if (LoginDetails.MaximizeWindow == 1)
            {
                WindowState = WindowState.Maximized;
            }
            else
            {
                if (LoginDetails.WindowHeight != 0)
                {
                    this.Height = LoginDetails.WindowHeight;
                    this.Width = LoginDetails.WindowWidth;
                }
            }

            // A forced update shows its dialog and then ends the process with Environment.Exit(0),
            // whatever the dialog returns.
            if (LoginDetails.ForceUpdate && Application.Current.Properties[2] == null)
            {
                CheckVersion window = new CheckVersion();
                window.Owner = this;
                window.Message = "This version is no longer supported. Please install the latest version.";
                window.Header = "Update Available";
                window.WindowType = 0;
                window.ShowDialog();
                Environment.Exit(0);
            }

            // A recommended update is offered once. The flag is cleared afterwards, so a later
            // Login instance in the same run won't show it again.
            if (LoginDetails.RecommendUpdate && Application.Current.Properties[2] == null)
            {
                CheckVersion window = new CheckVersion();
                window.Owner = this;
                window.Message = "There is a new version available for download.\nCurrent Version: " + LoginDetails.APPVersion + "\n  Latest Version: " + LoginDetails.LatestVersion;
                window.Header = "Update Available";
                window.LatestVersion = LoginDetails.LatestVersion.ToString();
                window.WindowType = 1;
                window.ShowDialog();
                LoginDetails.RecommendUpdate = false;
            }

            // Calls Common.KillProcessByName for these two process names each time the login
            // window loads.
            Common.KillProcessByName("DeviceAdmin");
            Common.KillProcessByName("POXUploadProcessing");
        }

        /// <summary>
        /// Only asks when ExitApplication is still true. A WindowResult of 1 ends the process. Any
        /// other answer cancels the close and keeps the login window open.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (Login.ExitApplication)
            {
                ErrorInfoWindow window = new ErrorInfoWindow();
                window.Owner = this;
                window.Message = "Are you sure you want to close the application?";
                window.Header = "Close";
                window.WindowType = 1;
                window.ShowDialog();
                if (window.WindowResult == 1)
                    Environment.Exit(0);
                else
                    e.Cancel = true;
            }
        }

        /// <summary>
        /// Runs on a worker thread. A failed request, a body that doesn't deserialize into a
        /// DataSet, or a DataSet with no tables throws here. BackgroundWorker passes that exception
        /// to the completion handler as e.Error. The first table becomes
        /// LoginDetails.dtDeviceDetails for later logins and other windows.
        /// </summary>
        private void backgroundWorker2_DoWork(object sender, DoWorkEventArgs e)
        {
            HttpClient client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/GetDevices").Result; string responseData = response.Content.ReadAsStringAsync().Result; LoginDetails.dtDeviceDetails = JsonConvert.DeserializeObject<DataSet>(responseData).Tables[0];
            backgroundWorker2.ReportProgress(100);
        }

        private void backgroundWorker2_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // When the device fetch failed, the user is told and the form is re-enabled.
            // LoginDetails already holds the customer values, but the window stays open and no
            // routing happens.
            if (e.Error != null)
            {
                ErrorInfoWindow errorWindow = new ErrorInfoWindow();
                errorWindow.Owner = this;
                errorWindow.Header = "Login Unsuccessful";
                errorWindow.Message = "Something went wrong. Please try again after some time.";
                errorWindow.WindowType = 0;
                errorWindow.ShowDialog();
                btnLogin.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
                return;
            }
            // Same routing as in backgroundWorker1_RunWorkerCompleted, with the tests in a
            // different order. Roles 2 and 16 always go to TestSelection. Otherwise more than one
            // branch leads to ChooseBranch, a LinkedCustomerID of "0" leads to TestSelection, and
            // any other value leads to ChooseEdition.
            if (LoginDetails.AvailableBranch > 1 && LoginDetails.RoleID != 2 && LoginDetails.RoleID != 16)
            {
                ExitApplication = false;
                // The window size is saved before closing so the next window can reuse it.
                if (WindowState == WindowState.Maximized)
                {
                    LoginDetails.MaximizeWindow = 1;
                }
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                DataSet dataSource;
                HttpClient client = new HttpClient();
                HttpResponseMessage response = new HttpResponseMessage();
                LoginDetails.chooseBranchList = new List<comboBoxSource>();
                client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
                // This request runs on the UI thread and blocks it until the response arrives. If
                // the status isn't 200, chooseBranchList stays empty and ChooseBranch still opens.
                response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/ChooseBranch?customerLoginID=" + UrlEncode(LoginDetails.CustomerLoginID)).Result; if (response.StatusCode == System.Net.HttpStatusCode.OK)
                {
                    string responseData = response.Content.ReadAsStringAsync().Result; dataSource = (DataSet)JObject.Parse(responseData).ToObject(typeof(DataSet));
                    foreach (DataRow row in dataSource.Tables[0].Rows)
                    {
                        comboBoxSource objcomboBoxSource = new comboBoxSource();
                        // Each branch row becomes one combo item. For example, CompanyName "Main
                        // Clinic" and BranchLogin "b1" give the text "Main Clinic (b1)", and the
                        // row's CustomerID becomes the value.
                        objcomboBoxSource.Text = row["CompanyName"].ToString() + " (" + row["BranchLogin"].ToString() + ")";
                        objcomboBoxSource.Value = row["CustomerID"].ToString();
                        LoginDetails.chooseBranchList.Add(objcomboBoxSource);
                    }
                }
                ChooseBranch window = new ChooseBranch();
                window.Owner = ParentWindow.ParentScreen;
                window.Show();
            }
            else
            {
                // Roles 2 and 16 and logins with no linked customer ("0") act as their own
                // customer. Current IDs are copied from the login's own IDs before TestSelection
                // opens.
                if (LoginDetails.LinkedCustomerID == "0" || LoginDetails.RoleID == 2 || LoginDetails.RoleID == 16)
                {
                    LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                    LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                    TestSelection window = new TestSelection();
                    window.Owner = ParentWindow.ParentScreen;
                    window.Show();
                }
                else
                {
                    ChooseEdition window = new ChooseEdition();
                    window.Owner = ParentWindow.ParentScreen;
                    window.Show();
                }
            }
            // Hidden first, then closed. ExitApplication was set false by the login worker, so
            // this close doesn't prompt.
            this.Visibility = Visibility.Hidden;
            Close();
        }

        /// <summary>
        /// Returns an empty string for null or empty input. Each character listed in
        /// reservedCharacters becomes '%' plus its code as two upper-case hex digits, and all other
        /// characters, spaces included, are copied unchanged. For example, "a@b/c" becomes
        /// "a%40b%2Fc", since '@' is 0x40 and '/' is 0x2F.
        /// </summary>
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
        /// Runs on a worker thread and only uses the LoginName and Password fields, never the
        /// controls. ErrorString is cleared first so a message from an earlier attempt can't be
        /// shown again.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            ErrorString = String.Empty;
            HttpClient client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            // Both credentials are escaped with UrlEncode before they are put into the query
            // string. Blocking on .Result is fine here because this runs off the UI thread.
            response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Login?username=" + UrlEncode(LoginName) + "&password=" + UrlEncode(Password) ?? "").Result;

            string responseData = response.Content.ReadAsStringAsync().Result;

            // A 200 response marks success, suppresses the quit prompt and parses the body as a
            // JObject for the completion handler.
            if (response.StatusCode == System.Net.HttpStatusCode.OK)
            {
                ExitApplication = false;
                LogInSuccess = true;
                responseObject = JsonConvert.DeserializeObject<JObject>(responseData);
            }
            else
            {
                // For 401 and 500 the server's body text becomes the user's message. Any other
                // status gets the generic message.
                if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                {
                    LogInSuccess = false;
                    ErrorString = responseData;
                }
                else if (response.StatusCode == HttpStatusCode.InternalServerError)
                {
                    LogInSuccess = false;
                    ErrorString = responseData;
                }
                else
                {
                    LogInSuccess = false;
                    ErrorString = "Something went wrong. Please try again after some time.";
                }
            }
            backgroundWorker1.ReportProgress(100);
        }

        /// <summary>
        /// Runs on the UI thread. An exception thrown in DoWork arrives as e.Error and is turned
        /// into a failed login with the generic message, whatever DoWork had set.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                LogInSuccess = false;
                ErrorString = "Something went wrong. Please try again after some time.";
            }
            if (LogInSuccess)
            {
                // The credentials go into properties 0 and 1 only when Remember Me is ticked.
                // RememberMe then writes them to isolated storage, or clears the stored data when
                // the box is unticked.
                if (Convert.ToBoolean(chkRememberMe.IsChecked))
                {
                    Application.Current.Properties[0] = txtLoginName.Text;
                    Application.Current.Properties[1] = txtPassword.Password;
                }
                RememberMe();
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                ExitApplication = false;
                // The log file name is "LOG_" followed by the current date as yyyyMMdd, inside the
                // application temp path. Common.CreateLogFile is called right after the path is
                // set.
                Common.LogFilePath = Common.GetApplicationTempPath() + "\\LOG_" + DateTime.Now.ToString("yyyyMMdd") + ".txt";
                Common.CreateLogFile();

                JObject resultSet = (JObject)responseObject["customer"];
                // GetValue returns null for a missing key. Convert then gives 0, "" or false, so
                // absent fields become zero or empty instead of throwing.
                int AvailableBranch = Convert.ToInt32(resultSet.GetValue("AvailableBranch"));
                string CompanyName = String.Empty;
                string CustomerName = String.Empty;
                string CustomerLoginName = String.Empty;
                string CustomerID = String.Empty;
                string LinkedCustomerID = String.Empty;
                string CustomerLoginID = String.Empty;
                int RoleID = 0;
                int LinkedRoleID = 0;
                int SessionTime = 0;
                int Counter = 0;
                int ParentCompany = 0;
                int LinkedParentCompany = 0;
                bool IsLinkedMemberShipExpired = false;
                int RestrictVPODDeviceUpload = 0;
                int LinkedRestrictVPODDeviceUpload = 0;
                // A multi-branch login only copies the IDs, name, role and session values.
                // Company, linked-customer and upload-restriction values keep their earlier
                // values, and LoginDetails.Login is not set.
                if (AvailableBranch > 1)
                {
                    CustomerID = Convert.ToString(resultSet.GetValue("CustomerID"));
                    CustomerLoginID = Convert.ToString(resultSet.GetValue("CustomerLoginID"));
                    // For a multi-branch login the display name comes from the
                    // CustomerLoginFirstName and CustomerLoginLastName fields joined by a space.
                    // For example, "Ann" and "Lee" give "Ann Lee".
                    CustomerName = Convert.ToString(resultSet.GetValue("CustomerLoginFirstName")) + " " + Convert.ToString(resultSet.GetValue("CustomerLoginLastName"));
                    RoleID = Convert.ToInt32(resultSet.GetValue("RoleID"));
                    SessionTime = Convert.ToInt32(resultSet.GetValue("SessionTimeOut"));
                    Counter = Convert.ToInt32(resultSet.GetValue("SessionOutCounter"));
                    LoginDetails.CustomerID = CustomerID;
                    LoginDetails.CustomerLoginID = CustomerLoginID;
                    LoginDetails.CustomerName = CustomerName;
                    LoginDetails.RoleID = RoleID;
                    LoginDetails.AvailableBranch = AvailableBranch;
                    LoginDetails.SessionTime = SessionTime;
                    LoginDetails.Counter = Counter;
                }
                else
                {
                    CompanyName = Convert.ToString(resultSet.GetValue("CompanyName"));
                    // In the single-branch case CustomerName comes from FirstName and LastName,
                    // while CustomerLoginName comes from the CustomerLogin name fields.
                    CustomerName = Convert.ToString(resultSet.GetValue("FirstName")) + " " + Convert.ToString(resultSet.GetValue("LastName"));
                    CustomerLoginName = Convert.ToString(resultSet.GetValue("CustomerLoginFirstName")) + " " + Convert.ToString(resultSet.GetValue("CustomerLoginLastName"));
                    CustomerID = Convert.ToString(resultSet.GetValue("CustomerID"));
                    LinkedCustomerID = Convert.ToString(resultSet.GetValue("LinkedCustomerID"));
                    RoleID = Convert.ToInt32(resultSet.GetValue("RoleID"));
                    LinkedRoleID = Convert.ToInt32(resultSet.GetValue("LinkedRoleID"));
                    SessionTime = Convert.ToInt32(resultSet.GetValue("SessionTimeOut"));
                    Counter = Convert.ToInt32(resultSet.GetValue("SessionOutCounter"));
                    ParentCompany = Convert.ToInt32(resultSet.GetValue("ParentCompany"));
                    LinkedParentCompany = Convert.ToInt32(resultSet.GetValue("LinkedParentCompany"));
                    IsLinkedMemberShipExpired = Convert.ToBoolean(resultSet.GetValue("IsLinkedMembershipExpired"));
                    RestrictVPODDeviceUpload = Convert.ToInt32(resultSet.GetValue("RestrictVPODDeviceUpload"));
                    LinkedRestrictVPODDeviceUpload = Convert.ToInt32(resultSet.GetValue("LinkedRestrictVPODDeviceUpload"));
                    LoginDetails.ParentCompany = ParentCompany;
                    LoginDetails.LinkedParentCompany = LinkedParentCompany;
                    LoginDetails.RestrictVPODDeviceUpload = RestrictVPODDeviceUpload;
                    LoginDetails.LinkedRestrictVPODDeviceUpload = LinkedRestrictVPODDeviceUpload;
                    LoginDetails.Login = txtLoginName.Text;
                    LoginDetails.CustomerID = CustomerID;
                    LoginDetails.LinkedCustomerID = LinkedCustomerID;
                    LoginDetails.CompanyName = CompanyName;
                    LoginDetails.CustomerName = CustomerName;
                    LoginDetails.CustomerLoginName = CustomerLoginName;
                    LoginDetails.RoleID = RoleID;
                    LoginDetails.LinkedRoleID = LinkedRoleID;
                    LoginDetails.IsLinkedMemberShipExpired = IsLinkedMemberShipExpired;
                    LoginDetails.AvailableBranch = AvailableBranch;
                    LoginDetails.SessionTime = SessionTime;
                    LoginDetails.Counter = Counter;
                }
                // When a non-empty device table is already loaded, routing happens here at once.
                // Otherwise backgroundWorker2 fetches it and its completion handler routes, with
                // the button still disabled and the loader still showing.
                if (LoginDetails.dtDeviceDetails != null && LoginDetails.dtDeviceDetails.Rows.Count != 0)
                {
                    // Roles 2 and 16 skip branch and edition choice and use their own IDs as the
                    // current ones.
                    if (LoginDetails.RoleID == 2 || LoginDetails.RoleID == 16)
                    {
                        LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                        LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                        TestSelection window = new TestSelection();
                        window.Owner = ParentWindow.ParentScreen;
                        window.Show();
                    }
                    else
                    {
                        if (LoginDetails.AvailableBranch > 1)
                        {
                            DataSet dataSource;
                            HttpClient client = new HttpClient();
                            HttpResponseMessage response = new HttpResponseMessage();
                            LoginDetails.chooseBranchList = new List<comboBoxSource>();
                            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
                            // The same branch-list request as in
                            // backgroundWorker2_RunWorkerCompleted. It also blocks the UI thread,
                            // and a non-200 status leaves the list empty.
                            response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/ChooseBranch?customerLoginID=" + UrlEncode(LoginDetails.CustomerLoginID)).Result; if (response.StatusCode == System.Net.HttpStatusCode.OK)
                            {
                                string responseDatanew = response.Content.ReadAsStringAsync().Result; dataSource = (DataSet)JObject.Parse(responseDatanew).ToObject(typeof(DataSet));
                                foreach (DataRow row in dataSource.Tables[0].Rows)
                                {
                                    comboBoxSource objcomboBoxSource = new comboBoxSource();
                                    objcomboBoxSource.Text = row["CompanyName"].ToString() + " (" + row["BranchLogin"].ToString() + ")";
                                    objcomboBoxSource.Value = row["CustomerID"].ToString();
                                    LoginDetails.chooseBranchList.Add(objcomboBoxSource);
                                }
                            }
                            ChooseBranch window = new ChooseBranch();
                            window.Owner = ParentWindow.ParentScreen;
                            window.Show();
                        }
                        else
                        {
                            // A LinkedCustomerID of "0" means there is no linked account to
                            // choose, so the login goes straight to TestSelection. Any other value
                            // opens ChooseEdition.
                            if (LoginDetails.LinkedCustomerID == "0")
                            {
                                LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                                LoginDetails.CurrentRoleID = LoginDetails.RoleID;
                                TestSelection window = new TestSelection();
                                window.Owner = ParentWindow.ParentScreen;
                                window.Show();
                            }
                            else
                            {
                                ChooseEdition window = new ChooseEdition();
                                window.Owner = ParentWindow.ParentScreen;
                                window.Show();
                            }
                        }
                    }
                    this.Visibility = Visibility.Hidden;
                    Close();
                }
                else
                {
                    // The device table is loaded before routing. This only starts the worker, so
                    // the current handler returns with the window still open.
                    backgroundWorker2.RunWorkerAsync();
                }
            }
            else
            {
                // An empty ErrorString shows no dialog. This happens when a 401 or 500 response
                // had an empty body. The form is re-enabled either way.
                if (ErrorString != "")
                {
                    ErrorInfoWindow window = new ErrorInfoWindow();
                    window.Owner = this;
                    window.Header = "Login Unsuccessful";
                    window.Message = ErrorString;
                    window.WindowType = 0;
                    window.ShowDialog();
                }
                btnLogin.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Disables the button and shows the loader before checking the fields, so a second click
        /// can't start the busy worker again. Blank checks use trimmed text, but the untrimmed
        /// values are what get sent.
        /// </summary>
        private void btnLogin_Click(object sender, RoutedEventArgs e)
        {
            Loader.Visibility = Visibility.Visible;
            btnLogin.IsEnabled = false;
            this.Cursor = System.Windows.Input.Cursors.Wait;
            string Error = string.Empty;
            if (txtLoginName.Text.Trim() == "")
            {
                Error = "'Login' must not be left blank";
            }
            if (txtPassword.Password.Trim() == "")
            {
                // When both fields are blank, the two messages are joined with a newline and shown
                // in one dialog.
                if (Error != "")
                {
                    Error += "\n";
                }
                Error += "'Password' must not be left blank";
            }
            if (Error == "")
            {
                LoginName = txtLoginName.Text;
                Password = txtPassword.Password;
                backgroundWorker1.RunWorkerAsync();
            }
            // The cursor goes back to the arrow right after the worker starts. The loader is what
            // shows the request is still running.
            this.Cursor = System.Windows.Input.Cursors.Arrow;
            // Validation failures undo the busy state and show the messages. No request is made.
            if (Error != "")
            {
                btnLogin.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
                ErrorInfoWindow objMessageWindow = new ErrorInfoWindow();
                objMessageWindow.Owner = this;
                objMessageWindow.Header = "Login Unsuccessful";
                objMessageWindow.Message = Error;
                objMessageWindow.WindowType = 0;
                objMessageWindow.ShowDialog();
            }
        }

        /// <summary>
        /// Saves the window size, suppresses the quit prompt and hands over to the login-code
        /// window, which is owned by ParentWindow.ParentScreen like the other follow-on windows.
        /// </summary>
        private void btnSignInViaLoginCode_Click(object sender, RoutedEventArgs e)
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
            LoginViaLoginCode window = new LoginViaLoginCode();
            window.Owner = ParentWindow.ParentScreen;
            window.Show();
            this.Visibility = Visibility.Hidden;
            Close();
        }

        private void txtPassword_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the password box raises the Login button's Click event, so it runs the same
            // validation and request as a click. Marking the key handled stops further handling of
            // the key press.
            if (e.Key == System.Windows.Input.Key.Return)
            {
                e.Handled = true;
                btnLogin.RaiseEvent(new RoutedEventArgs(ButtonBase.ClickEvent));
            }
        }

        /// <summary>
        /// this method is called to save the login credentials for the user
        /// </summary>
        private void RememberMe()
        {
            // Only a SecurityException is caught and shown in a message box. Any other exception
            // goes back to the caller.
            try
            {
                if (Convert.ToBoolean(chkRememberMe.IsChecked))
                {
                    var userstore = Common.GetUserStore();
                    // FileMode.Create replaces any earlier "VTX" file. It holds the login name on
                    // the first line and the password, passed through Common.ProtectText, on the
                    // second.
                    var savefolder = new System.IO.IsolatedStorage.IsolatedStorageFileStream("VTX", FileMode.Create, userstore);
                    StreamWriter writer = new StreamWriter(savefolder);
                    // If property 0 was never set, the file is still created but left empty.
                    if (Application.Current.Properties[0] != null)
                    {
                        writer.WriteLine(Application.Current.Properties[0].ToString());
                        writer.WriteLine(Common.ProtectText(Application.Current.Properties[1].ToString()));
                    }
                    writer.Flush();
                    writer.Close();
                }
                else
                {
                    // Unticking Remember Me clears the stored login name and removes the whole
                    // user store that Common.GetUserStore returns, saved file included.
                    Application.Current.Properties[0] = null;
                    var userstore = Common.GetUserStore();
                    userstore.Remove();
                }
            }
            catch (System.Security.SecurityException ex)
            {
                System.Windows.MessageBox.Show(ex.Message);
            }
        }
    }
}
