/*
 * Lets a user sign in with a six-digit code, using static LoginDetails and PatientDetails as the
 * session state shared with other windows. The constructor clears that state and wires two
 * BackgroundWorkers. The click handler validates the code, then backgroundWorker1 calls
 * SignInViaSignInCode, and its completion handler copies the returned customer fields into
 * LoginDetails. If a device table is already loaded, that handler opens TestSelection or
 * ChooseEdition; otherwise backgroundWorker2 fetches the device list and its completion handler
 * does the routing. ExitApplication decides whether closing asks to quit, and PreferredScreen
 * saves the checkbox choice and Application.Current.Properties entries to an isolated storage
 * file.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using MireRa.Class;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for LoginViaLoginCode.xaml
    /// </summary>
    public partial class LoginViaLoginCode : Window
    {
        /// <summary>
        /// Parsed body of a successful sign-in response. It is set by backgroundWorker1_DoWork on a
        /// worker thread and read by backgroundWorker1_RunWorkerCompleted on the UI thread, and it
        /// stays null after a failed request.
        /// </summary>
        JObject responseObject = null;
        /// <summary>
        /// Copied from the text box on the UI thread before the worker starts, so the worker never
        /// reads the control.
        /// </summary>
        private string SignInCode;
        /// <summary>
        /// Height and width are taken from LoginDetails when the window loads. A successful sign-in
        /// writes them back when the window is not maximized, so the size this window opened with
        /// is passed on, not its current size.
        /// </summary>
        public double height;
        public double width;
        public Window win;
        /// <summary>
        /// Message for a failed sign-in. It is cleared at the start of each request, and an empty
        /// value means no error dialog is shown.
        /// </summary>
        string ErrorString;
        public bool LogInSuccess = false;

        /// <summary>
        /// True means a close is a user request to quit, so Window_Closing asks for confirmation.
        /// Each path that moves to another window sets it false before calling Close.
        /// </summary>
        bool ExitApplication = true;

        /// <summary>
        /// Runs the sign-in request.
        /// </summary>
        System.ComponentModel.BackgroundWorker backgroundWorker1 = new System.ComponentModel.BackgroundWorker();

        /// <summary>
        /// Fetches the device list when a successful sign-in finds none loaded yet.
        /// </summary>
        System.ComponentModel.BackgroundWorker backgroundWorker2 = new System.ComponentModel.BackgroundWorker();

        public LoginViaLoginCode()
        {
            InitializeComponent();

            // Clears the shared session and patient fields so values from an earlier session don't
            // carry into this sign-in.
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

            // Only DoWork and RunWorkerCompleted are attached. DoWork runs off the UI thread, and
            // the completion handlers run back on it, where they may touch controls.
            backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(backgroundWorker1_DoWork);
            backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(backgroundWorker1_RunWorkerCompleted);
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;

            backgroundWorker2.DoWork += new System.ComponentModel.DoWorkEventHandler(backgroundWorker2_DoWork);
            backgroundWorker2.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(backgroundWorker2_RunWorkerCompleted);
            backgroundWorker2.WorkerSupportsCancellation = true;
            backgroundWorker2.WorkerReportsProgress = true;


        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // PreferredScreen stores true, or a string ending in True, in Properties[2] when the
            // box is ticked, and may set it to null when it is not. A non-null value starts the
            // box ticked.
            if (System.Windows.Application.Current.Properties[2] != null)
            {
                chkPreferredScreen.IsChecked = true;
            }

            // A forced update shows a blocking dialog and then ends the process, so nothing below
            // it runs.
            if (LoginDetails.ForceUpdate)
            {
                CheckVersion checkVersion = new CheckVersion();
                checkVersion.Owner = this;
                checkVersion.Message = "This version is no longer supported. Please install the latest version.";
                checkVersion.Header = "Update Available";
                checkVersion.WindowType = 0;
                checkVersion.ShowDialog();

                Environment.Exit(0);
            }

            if (LoginDetails.RecommendUpdate)
            {
                CheckVersion checkVersion = new CheckVersion();
                checkVersion.Owner = this;
                checkVersion.Message = "There is a new version available for download." + "\n" + "Current Version: " + LoginDetails.APPVersion + "\n" + "  Latest Version: " + LoginDetails.LatestVersion;
                checkVersion.Header = "Update Available";
                checkVersion.LatestVersion = LoginDetails.LatestVersion.ToString();
                checkVersion.WindowType = 1;
                checkVersion.ShowDialog();
                // Clearing the flag stops later loads of this window from showing the
                // recommendation again.
                LoginDetails.RecommendUpdate = false;
            }

            // Restores the maximized state the previous window left in LoginDetails.
            if (LoginDetails.MaximizeWindow == 1)
            {
                WindowState = WindowState.Maximized;
            }

            height = LoginDetails.WindowHeight;
            width = LoginDetails.WindowWidth;
            // The Loader stays hidden until a sign-in request starts.
            this.Loader.Visibility = Visibility.Hidden;
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Opens a fixed page in the default browser. The hyperlink's own Uri from the event
            // args is not used.
            Process.Start("https://signin.example/Admin/Admin/GenerateSignInCode");
        }

        private void btnLoginViaLoginCode_Click(object sender, RoutedEventArgs e)
        {
            // PreferredScreen runs before validation, so the checkbox choice is saved whether or
            // not the code passes.
            PreferredScreen();

            this.Loader.Visibility = Visibility.Visible;

            // The button stays disabled until a validation error or a failure handler enables it
            // again. This prevents a second RunWorkerAsync while backgroundWorker1 is busy, which
            // would throw.
            btnLoginViaLoginCode.IsEnabled = false;

            this.Cursor = Cursors.Wait;

            string strErrorMsg = string.Empty;

            // Errors collect one per line. "12ab" gets both the length message and the numeric
            // message, while "1234567" fails only the length rule.
            if (txtLoginCode.Text == "")
            {
                strErrorMsg += "'Login Code' must not be left blank";
            }
            else
            {
                if (!(txtLoginCode.Text.Length == 6))
                {
                    if (strErrorMsg != "") { strErrorMsg += "\n"; }
                    strErrorMsg += "'Login Code' must be 6 digit.";
                }

                int Id;
                bool isValid = int.TryParse(txtLoginCode.Text, out Id);
                if (!isValid)
                {
                    if (strErrorMsg != "") { strErrorMsg += "\n"; }
                    strErrorMsg += "'Login Code' only accepts numeric value.\nNo alphabet and special characters are permitted.";
                }
            }

            if (strErrorMsg != "")
            {
                btnLoginViaLoginCode.IsEnabled = true;
                this.Loader.Visibility = Visibility.Hidden;
                ErrorInfoWindow errorInfoWindow = new ErrorInfoWindow();
                errorInfoWindow.Owner = this;
                errorInfoWindow.Header = "Login Unsuccessful";
                errorInfoWindow.Message = strErrorMsg;
                errorInfoWindow.WindowType = 0;
                errorInfoWindow.ShowDialog();
            }


            // Only a valid code starts the request. From here the worker's completion handler
            // controls the Loader and the button.
            if (strErrorMsg == "")
            {
                SignInCode = txtLoginCode.Text;
                backgroundWorker1.RunWorkerAsync();
            }

            // The cursor goes back to the arrow at once because the request runs in the
            // background, and the Loader shows that work is in progress.
            this.Cursor = Cursors.Arrow;
        }

        /// <summary>
        /// Blocks on .Result for both the request and the body. It sets LogInSuccess and either
        /// responseObject or ErrorString. A thrown exception, such as a network failure, reaches
        /// backgroundWorker1_RunWorkerCompleted as e.Error.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            ErrorString = string.Empty;
            HttpClient HttpClient = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            HttpClient.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();

            response = HttpClient.GetAsync(LoginDetails.APIBaseURL + "/api" + "/app" + "/SignInViaSignInCode" + "?" + "signInCode=" + SignInCode ?? "").Result;

            // The body is read for every status, because for 401 and 500 it becomes the message
            // shown to the user.
            string result = response.Content.ReadAsStringAsync().Result;

            if (response.StatusCode == HttpStatusCode.OK)
            {
                // Sets the static Login.ExitApplication flag, which is separate from this window's
                // own ExitApplication field.
                MireRa.Login.ExitApplication = false;

                LogInSuccess = true;
                responseObject = JsonConvert.DeserializeObject<JObject>(result);

            }
            else
            {
                // 401 and 500 show the server's body text, and any other non-OK status gets a
                // fixed message.
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    LogInSuccess = false;
                    ErrorString = result;
                }
                else if (response.StatusCode == HttpStatusCode.InternalServerError)
                {
                    LogInSuccess = false;
                    ErrorString = result;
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
        /// Deserializes the body as a DataSet and keeps its first table in
        /// LoginDetails.dtDeviceDetails; the status code is not checked. A failed request, a body
        /// that can't be parsed or a DataSet with no tables throws, and this reaches
        /// backgroundWorker2_RunWorkerCompleted as e.Error.
        /// </summary>
        private void backgroundWorker2_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            HttpClient HttpClient = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            HttpClient.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();

            response = HttpClient.GetAsync(LoginDetails.APIBaseURL + "/api/app/GetDevices").Result;

            string result = response.Content.ReadAsStringAsync().Result;

            LoginDetails.dtDeviceDetails = JsonConvert.DeserializeObject<System.Data.DataSet>(result).Tables[0];

            backgroundWorker2.ReportProgress(100);
        }

        /// <summary>
        /// Saves the window state and opens the Login window. ExitApplication is cleared first so
        /// the Close below doesn't ask to quit.
        /// </summary>
        private void btnLoginViaLoginCode_SignInADifferentWay_Click(object sender, RoutedEventArgs e)
        {
            PreferredScreen();
            // Maximized is stored as 1 and the saved size is left unchanged. Otherwise 0 is stored
            // along with the window's actual size.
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

            ExitApplication = false;

            Login login = new Login();
            login.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The close came from the user, so a confirmation is shown: WindowResult 1 ends the
            // process, and any other result cancels the close. PreferredScreen runs in between, so
            // the choice is saved before the process exits.
            if (ExitApplication)
            {
                ErrorInfoWindow errorInfoWindow = new ErrorInfoWindow();
                errorInfoWindow.Owner = this;
                errorInfoWindow.Message = "Are you sure you want to close the application?";
                errorInfoWindow.Header = "Close";
                errorInfoWindow.WindowType = 1;
                errorInfoWindow.ShowDialog();
                PreferredScreen();
                if (errorInfoWindow.WindowResult == 1) { Environment.Exit(0); } else { e.Cancel = true; }
            }
            else
            {
                // Detaches the auto-logoff handler so it no longer targets this window once it
                // closes to move to another.
                Class.AutoLogOffHelper.ForceAutoLogOffEvent -= AutoLogOffEvent;
            }
        }

        /// <summary>
        /// Shows LogOffWarning modally. WindowResult 0 means the countdown ran out or the dialog
        /// closed without the button, and it returns to the Login window the same way the
        /// sign-in-another-way button does. Result 1 leaves this window open.
        /// </summary>
        private void AutoLogOffEvent()
        {
            LogOffWarning logOffWarning = new LogOffWarning();
            // The owner is set only when the application's main window is not itself a
            // LogOffWarning, which is checked by comparing the type name returned by ToString.
            if (System.Windows.Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning") logOffWarning.Owner = this;
            logOffWarning.ShowDialog();
            if (logOffWarning.WindowResult == 0)
            {
                ExitApplication = false;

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
                Login login = new Login();
                login.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        private void PreferredScreen()
        {
            // Rewrites the isolated storage file "VTX" on each call. When the box is ticked, the
            // file gets Properties[0], Properties[1] passed through Common.ProtectText, and the
            // flag, one per line. A SecurityException is shown in a message box and nothing more
            // is saved; other exceptions reach the caller.
            try
            {
                if (Convert.ToBoolean(chkPreferredScreen.IsChecked))
                {
                    System.IO.IsolatedStorage.IsolatedStorageFile _isolatedStorageFile;
                    // Chooses the per-user store by whether the current AppDomain has an
                    // activation context.
                    if (AppDomain.CurrentDomain.ActivationContext == null)
                    {
                        _isolatedStorageFile = System.IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForAssembly();
                    }
                    else
                    {
                        _isolatedStorageFile = System.IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForApplication();
                    }

                    // When Properties[0] is set, the first two lines of the existing file are read
                    // back into Properties[0] and Properties[1] before the file is overwritten.
                    // The second line goes through Common.UnprotectText.
                    if (System.Windows.Application.Current.Properties[0] != null)
                    {
                        System.IO.StreamReader streamReaderD = new System.IO.StreamReader(new System.IO.IsolatedStorage.IsolatedStorageFileStream("VTX", System.IO.FileMode.OpenOrCreate, _isolatedStorageFile));
                        if (streamReaderD != null)
                        {
                            System.Windows.Application.Current.Properties[0] = streamReaderD.ReadLine();
                            System.Windows.Application.Current.Properties[1] = Common.UnprotectText(streamReaderD.ReadLine());
                        }
                        streamReaderD.Close();

                    }

                    System.Windows.Application.Current.Properties[2] = true;
                    // FileMode.Create truncates the file, so it holds only what is written below.
                    System.IO.StreamWriter streamWriterD = new System.IO.StreamWriter(new System.IO.IsolatedStorage.IsolatedStorageFileStream("VTX", System.IO.FileMode.Create, _isolatedStorageFile));
                    if (System.Windows.Application.Current.Properties[0] != null)
                    {
                        streamWriterD.WriteLine(System.Windows.Application.Current.Properties[0].ToString());
                        streamWriterD.WriteLine(Common.ProtectText(System.Windows.Application.Current.Properties[1].ToString()));
                        streamWriterD.WriteLine(System.Windows.Application.Current.Properties[2].ToString());
                    }
                    else
                    {
                        // With no Properties[0], two blank lines come before "True" so the flag
                        // still sits on the third line. Properties[2] keeps that multi-line
                        // string, which is non-null for Window_Loaded.
                        System.Windows.Application.Current.Properties[2] = System.Environment.NewLine + System.Environment.NewLine + true.ToString();
                        streamWriterD.WriteLine(System.Windows.Application.Current.Properties[2].ToString());
                    }

                    streamWriterD.Flush();
                    streamWriterD.Close();
                }
                else
                {
                    // Unticked: Common.GetUserStore is used instead of the activation-context
                    // choice above. If Properties[0] is set, the first two lines are written and
                    // Properties[2] becomes null; otherwise the file is left empty.
                    System.IO.IsolatedStorage.IsolatedStorageFile _isolatedStorageFile = Common.GetUserStore();
                    System.IO.StreamWriter streamWriterD = new System.IO.StreamWriter(new System.IO.IsolatedStorage.IsolatedStorageFileStream("VTX", System.IO.FileMode.Create, _isolatedStorageFile));
                    if (System.Windows.Application.Current.Properties[0] != null)
                    {
                        streamWriterD.WriteLine(System.Windows.Application.Current.Properties[0].ToString());
                        streamWriterD.WriteLine(Common.ProtectText(System.Windows.Application.Current.Properties[1].ToString()));
                        System.Windows.Application.Current.Properties[2] = null;
                    }
                    streamWriterD.Flush();
                    streamWriterD.Close();
                }
            }
            catch (SecurityException ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        #region Backgroundworker

        #region Backgroundworker1
        private void backgroundWorker1_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // An exception from DoWork becomes the generic failure message, whatever LogInSuccess
            // was before.
            if (e.Error != null)
            {
                LogInSuccess = false;
                ErrorString = "Something went wrong. Please try again after some time.";
            }
            if (LogInSuccess)
            {
                // On success, window state and size are saved first. The non-maximized size comes
                // from the height and width captured at load.
                if (WindowState == WindowState.Maximized)
                {
                    LoginDetails.MaximizeWindow = 1;
                }
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.height;
                    LoginDetails.WindowWidth = this.width;
                }
                // The name uses the local date in yyyyMMdd form, so each day gets its own LOG_
                // file in the application temp path.
                Common.LogFilePath = Common.GetApplicationTempPath() + "\\LOG_" + DateTime.Now.ToString("yyyyMMdd") + ".txt";
                Common.CreateLogFile();

                // The response must contain a customer object. A missing field below becomes ""
                // for strings, 0 for numbers and false for booleans, because Convert returns those
                // defaults for null.
                JObject customer = (JObject)responseObject["customer"];

                string Login = Convert.ToString(customer.GetValue("Login"));
                string CompanyName = Convert.ToString(customer.GetValue("CompanyName"));
                string CustomerName = Convert.ToString(customer.GetValue("FirstName")) + " " + Convert.ToString(customer.GetValue("LastName"));
                string CustomerID = Convert.ToString(customer.GetValue("CustomerID"));
                string LinkedCustomerID = Convert.ToString(customer.GetValue("LinkedCustomerID"));
                int RoleID = Convert.ToInt32(customer.GetValue("RoleID"));
                int LinkedRoleID = Convert.ToInt32(customer.GetValue("LinkedRoleID"));
                int SessionTimeOut = Convert.ToInt32(customer.GetValue("SessionTimeOut"));
                int SessionOutCounter = Convert.ToInt32(customer.GetValue("SessionOutCounter"));
                int ParentCompany = Convert.ToInt32(customer.GetValue("ParentCompany"));
                int LinkedParentCompany = Convert.ToInt32(customer.GetValue("LinkedParentCompany"));
                bool IsLinkedMembershipExpired = Convert.ToBoolean(customer.GetValue("IsLinkedMembershipExpired"));
                int RestrictVPODDeviceUpload = Convert.ToInt32(customer.GetValue("RestrictVPODDeviceUpload"));
                int LinkedRestrictVPODDeviceUpload = Convert.ToInt32(customer.GetValue("LinkedRestrictVPODDeviceUpload"));

                LoginDetails.ParentCompany = ParentCompany;
                LoginDetails.LinkedParentCompany = LinkedParentCompany;
                LoginDetails.RestrictVPODDeviceUpload = RestrictVPODDeviceUpload;
                LoginDetails.LinkedRestrictVPODDeviceUpload = LinkedRestrictVPODDeviceUpload;

                LoginDetails.Login = Login;
                LoginDetails.CustomerID = CustomerID;
                LoginDetails.LinkedCustomerID = LinkedCustomerID;
                LoginDetails.CompanyName = CompanyName;
                LoginDetails.CustomerName = CustomerName;
                LoginDetails.RoleID = RoleID;
                LoginDetails.LinkedRoleID = LinkedRoleID;
                LoginDetails.IsLinkedMemberShipExpired = IsLinkedMembershipExpired;
                LoginDetails.SessionTime = SessionTimeOut;
                // SessionOutCounter becomes LoginDetails.Counter, the number of one-second ticks
                // that LogOffWarning counts down.
                LoginDetails.Counter = SessionOutCounter;

                // With a device table already loaded, routing happens here. Otherwise
                // backgroundWorker2 fetches the table, and its completion handler routes.
                if (LoginDetails.dtDeviceDetails != null && LoginDetails.dtDeviceDetails.Rows.Count > 0)
                {
                    ExitApplication = false;

                    // RoleID 2 or 16, or a LinkedCustomerID of "0", acts as its own customer and
                    // goes to TestSelection. Any other account goes to ChooseEdition without
                    // CurrentCustomerID and CurrentRoleID being set here.
                    if (LoginDetails.RoleID == 2 || LoginDetails.RoleID == 16)
                    {
                        LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                        LoginDetails.CurrentRoleID = LoginDetails.RoleID;

                        TestSelection testSelectionPage = new TestSelection();
                        // The next window is owned by ParentWindow.ParentScreen rather than by
                        // this window, which closes just after.
                        testSelectionPage.Owner = ParentWindow.ParentScreen;
                        testSelectionPage.Show();
                    }
                    else
                    {
                        ExitApplication = false;

                        if (LoginDetails.LinkedCustomerID == "0")
                        {
                            LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                            LoginDetails.CurrentRoleID = LoginDetails.RoleID;

                            TestSelection testSelectionPage = new TestSelection();
                            testSelectionPage.Owner = ParentWindow.ParentScreen;
                            testSelectionPage.Show();
                        }
                        else
                        {
                            ChooseEdition chooseEdition = new ChooseEdition();
                            chooseEdition.Owner = ParentWindow.ParentScreen;
                            chooseEdition.Show();
                        }
                    }
                    this.Visibility = Visibility.Hidden;
                    this.Close();
                }
                else
                {
                    // The Loader stays visible and the button stays disabled while the device list
                    // loads.
                    backgroundWorker2.RunWorkerAsync();
                }
            }
            else
            {
                // An empty ErrorString skips the dialog, but the form is still reset.
                if (ErrorString != "")
                {
                    ErrorInfoWindow errorInfoWindow = new ErrorInfoWindow();
                    errorInfoWindow.Owner = this;
                    errorInfoWindow.Header = "Login Unsuccessful";
                    errorInfoWindow.Message = ErrorString;
                    errorInfoWindow.WindowType = 0;
                    errorInfoWindow.ShowDialog();
                }
                btnLoginViaLoginCode.IsEnabled = true;
                // Clearing the box means the next attempt needs a newly typed code.
                txtLoginCode.Clear();
                this.Loader.Visibility = Visibility.Hidden;
            }
        }
        #endregion

        #region Backgroundworker2
        /// <summary>
        /// Routes as backgroundWorker1_RunWorkerCompleted does: RoleID 2 or 16, or a
        /// LinkedCustomerID of "0", goes to TestSelection, and otherwise ChooseEdition opens. It
        /// saves the current size and persists the preferred-screen choice after opening the next
        /// screen. A failed device list request is shown and the form resets.
        /// </summary>
        private void backgroundWorker2_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // A failed device request ends here with the window still open; ExitApplication is
            // untouched, so a later close still asks for confirmation.
            if (e.Error != null)
            {
                ErrorInfoWindow errorInfoWindow = new ErrorInfoWindow();
                errorInfoWindow.Owner = this;
                errorInfoWindow.Header = "Login Unsuccessful";
                errorInfoWindow.Message = "Something went wrong. Please try again after some time.";
                errorInfoWindow.WindowType = 0;
                errorInfoWindow.ShowDialog();
                btnLoginViaLoginCode.IsEnabled = true;
                this.Loader.Visibility = Visibility.Hidden;
                return;
            }
            if (LoginDetails.LinkedCustomerID == "0" || LoginDetails.RoleID == 2 || LoginDetails.RoleID == 16)
            {
                ExitApplication = false;
                LoginDetails.CurrentCustomerID = LoginDetails.CustomerID;
                LoginDetails.CurrentRoleID = LoginDetails.RoleID;

                // Unlike backgroundWorker1_RunWorkerCompleted, this branch stores ActualHeight and
                // ActualWidth, the window's size at this moment.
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

                TestSelection testSelectionPage = new TestSelection();
                testSelectionPage.Owner = ParentWindow.ParentScreen;
                testSelectionPage.Show();
                PreferredScreen();
            }
            else
            {
                ExitApplication = false;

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

                ChooseEdition chooseEdition = new ChooseEdition();
                chooseEdition.Owner = ParentWindow.ParentScreen;
                chooseEdition.Show();
                PreferredScreen();
            }
            // Both branches cleared ExitApplication, so this Close goes through Window_Closing
            // without a prompt.
            this.Visibility = Visibility.Hidden;
            this.Close();
        }
        #endregion

        #endregion
    }
}
