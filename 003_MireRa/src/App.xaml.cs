/*
 * Runs the WPF application's life-cycle hooks. Startup sets shared values on LoginDetails, asks
 * the web API which versions are current and required, and loads three saved values from isolated
 * storage into Application.Properties keys 0 to 2. Exit writes those keys back in the same line
 * order, then ends two helper processes. The constructor registers a handler for dispatcher
 * exceptions, which logs details and shows a crash dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using System.Windows;
using System.Net;
using System.Net.Http;
using MireRa.Class;
using Newtonsoft.Json;
using System.IO.IsolatedStorage;
using System.IO;
using System.Reflection;
using System.Windows.Controls;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        private void Application_Activated(object sender, System.EventArgs e)
        {
            // When the application gains focus, each of its open windows is activated as well.
            foreach (Window window in Current.Windows)
                window.Activate();
        }

        private void Application_Startup(object sender, StartupEventArgs e) {

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        
            LoginDetails.CopyRight = "© 2006 - " + DateTime.Now.Year + " JalroRio, Inc.";
            LoginDetails.ApplicationTitle = "JalroRio Overnight Oximetry Test Upload";
            LoginDetails.SessionTime = 30;
            // The counter starts at the full session length of 30.
            LoginDetails.Counter = LoginDetails.SessionTime;
            LoginDetails.APPVersion = Assembly.GetEntryAssembly().GetName().Version;
            LoginDetails.ExecutingDirectoryPath = Common.GetExecutingDirectoryName();
            LoginDetails.ForceUpdate = false;
            LoginDetails.RecommendUpdate = false;
            LoginDetails.IsAdministratorUser = true;
            LoginDetails.APIBaseURL = "https://api.jalrorio.example";
            LoginDetails.SetupFileURL = "https://www.jalrorio.example/DynDocs/App/setup.exe";
            try
            {
                HttpClient httpClient = new HttpClient() { };
                HttpResponseMessage response = new HttpResponseMessage();
                // The call blocks on Result. Any status other than OK skips the version checks, so
                // ForceUpdate and RecommendUpdate stay false.
                response = httpClient.GetAsync(LoginDetails.APIBaseURL + "/api/app/CheckVersion").Result;
                if (response.StatusCode == HttpStatusCode.OK)
                {   
                    var jsonString = response.Content.ReadAsStringAsync().Result;
                    var appVersions = JsonConvert.DeserializeObject<APPVersions>(jsonString);

                    Version MinversionNumber = new Version(appVersions.MinVersion);
                    Version CurrrentversionNumber = new Version(appVersions.CurrrentVersion);
                    LoginDetails.LatestVersion = CurrrentversionNumber;
                    LoginDetails.ReleaseNotes = appVersions.ReleaseNotes;
                    if (MinversionNumber.CompareTo(LoginDetails.APPVersion) > 0)
                    {
                        LoginDetails.ForceUpdate = true;
                    }
                    // The administrator check runs only when a newer version is offered.
                    if (CurrrentversionNumber.CompareTo(LoginDetails.APPVersion) > 0)
                    {
                        LoginDetails.RecommendUpdate = true;
                        WindowsPrincipal principal = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                        WindowsIdentity identity = System.Security.Principal.WindowsIdentity.GetCurrent();
                        if (identity != null)
                        {                   
                            List<System.Security.Claims.Claim> claims = new List<System.Security.Claims.Claim>(principal.Claims);
                            // IsAdministratorUser starts as true and is cleared only when no claim
                            // value of the current user contains this SID string.
                            System.Security.Claims.Claim sidClaim = claims.Find(p => p.Value.Contains("S-1-5-32-544"));

                            if (sidClaim == null)
                            {
                                LoginDetails.IsAdministratorUser = false;
                            }
                        }
                    }
                }
                IsolatedStorageFile storage;
                // With an activation context the per-application store is used; otherwise the
                // per-assembly store is used.
                if (AppDomain.CurrentDomain.ActivationContext != null)
                {
                    storage = IsolatedStorageFile.GetUserStoreForApplication();
                }
                else
                {
                    storage = IsolatedStorageFile.GetUserStoreForAssembly();
                }
                // OpenOrCreate creates an empty file on first run. ReadLine then returns null, so
                // all three keys are null. The lines are read by position: key 0, the protected
                // key 1, then key 2.
                var reader = new StreamReader(new IsolatedStorageFileStream("VTX", FileMode.OpenOrCreate, storage));
                if (reader != null)
                {
                    Application.Current.Properties[0] = reader.ReadLine();
                    Application.Current.Properties[1] = Common.UnprotectText(reader.ReadLine());
                    Application.Current.Properties[2] = reader.ReadLine();
                }
                reader.Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                // After the message is shown, the exception is rethrown, so startup does not
                // complete.
                throw;
            }
            // These overrides affect every DependencyObject. Tooltips stay open for Int32.MaxValue
            // milliseconds and open below their target.
            ToolTipService.ShowDurationProperty.OverrideMetadata(typeof(DependencyObject), new FrameworkPropertyMetadata(Int32.MaxValue));
            ToolTipService.PlacementProperty.OverrideMetadata(typeof(DependencyObject), new FrameworkPropertyMetadata(System.Windows.Controls.Primitives.PlacementMode.Bottom));
        }
        private void Application_Exit(object sender, ExitEventArgs e)
        {
            try
            {
                // This must resolve to the same store that startup read, or the next launch will
                // not find these values.
                IsolatedStorageFile storage = Common.GetUserStore();
                var writer = new StreamWriter(new IsolatedStorageFileStream("VTX", FileMode.Create, storage));
                // FileMode.Create has already truncated the file, so when keys 0 and 2 are null the
                // saved settings end up empty.
                if (Application.Current.Properties[0] != null)
                {
                    writer.WriteLine(Application.Current.Properties[0].ToString());
                    // Key 1 is written only together with key 0. Convert.ToString turns a null
                    // value into an empty string before it is protected.
                    writer.WriteLine(Common.ProtectText(Convert.ToString(Application.Current.Properties[1])));
                }
                // If key 0 is null but key 2 is set, only one line is written, and the next
                // startup reads it into key 0.
                if (Application.Current.Properties[2] != null)
                    writer.WriteLine(Application.Current.Properties[2].ToString());
                writer.Flush();
                writer.Close();
            }
            catch (System.Security.SecurityException ex)
            {
                MessageBox.Show(ex.Message);
                throw;
            }
            Common.KillProcessByName("DeviceAdmin");
            Common.KillProcessByName("POXUploadProcessing");
        }
        public App()
        {
            // The handler is attached in the constructor, so it is in place before Startup runs.
            this.Dispatcher.UnhandledException += OnDispatcherUnhandledException;
        }

        void OnDispatcherUnhandledException(object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs e)
        {
            Common.LogLineBreak();
            // Customer fields are logged only when a customer ID is set and is not "0".
            if(LoginDetails.CustomerID != "" && LoginDetails.CustomerID != "0")
            {
                Common.LogActivity("Customer ID: " + LoginDetails.CustomerID);
                Common.LogActivity("Company Name: " + LoginDetails.CompanyName);
                Common.LogActivity("Current Customer ID: " + LoginDetails.CurrentCustomerID);
            }
            string strHostName = System.Net.Dns.GetHostName();
            // Only the first address returned for the host name is logged.
            string clientIPAddress = System.Net.Dns.GetHostByName(strHostName).AddressList[0].ToString();
            Common.LogActivity("IP Address: " + clientIPAddress);
            Common.LogActivity(e.Exception.ToString());
            Common.LogLineBreak();
            // The crash dialog is modal and owned by the main window. Handled is never set, so the
            // exception still counts as unhandled after the dialog closes.
            CrashReport cr = new CrashReport();
            cr.Owner = Application.Current.MainWindow;
            cr.ShowDialog();
        }
    }
}
