using System;
using System.Configuration;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.IO.IsolatedStorage;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;

namespace MireRa.Class
{
    static class Common
    {
        private const int WM_KEYFIRST = 0x0100;
        private const int WM_KEYLAST = 0x0109;
        private const int WM_MOUSEFIRST = 0x0200;
        private const int WM_MOUSELAST = 0x020E;

        /// <summary>
        /// The day's log. Set at login; until then the log goes to the day's default file.
        /// </summary>
        public static string LogFilePath;

        private static string LogFile
        {
            get { return LogFilePath ?? GetApplicationTempPath() + "\\LOG_" + DateTime.Now.ToString("yyyyMMdd") + ".txt"; }
        }

        /// <summary>
        /// The hook every screen adds to its window: keyboard and mouse input restarts the
        /// auto-logoff clock. No message is marked handled.
        /// </summary>
        public static IntPtr CallBackMethod(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if ((msg >= WM_KEYFIRST && msg <= WM_KEYLAST) || (msg >= WM_MOUSEFIRST && msg <= WM_MOUSELAST))
            {
                AutoLogOffHelper.ResetLogoffTimer();
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Ends every process of that name and returns whether none is left.
        /// </summary>
        public static bool KillProcessByName(string processName)
        {
            foreach (Process process in Process.GetProcessesByName(processName))
            {
                try
                {
                    process.Kill();
                    process.WaitForExit(5000);
                }
                catch (Win32Exception)
                {
                    // Not ours to end; counted below as still running.
                }
                catch (InvalidOperationException)
                {
                    // It ended by itself meanwhile.
                }
            }
            return Process.GetProcessesByName(processName).Length == 0;
        }

        /// <summary>
        /// The remembered password is saved in the "VTX" store encrypted for the current Windows
        /// user, as base64 on one line.
        /// </summary>
        public static string ProtectText(string text)
        {
            return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(text), null, DataProtectionScope.CurrentUser));
        }

        /// <summary>
        /// Reads a line written by ProtectText. A line that does not decrypt, such as a password
        /// saved in plain text before, or none at all, is returned as it stands.
        /// </summary>
        public static string UnprotectText(string text)
        {
            try
            {
                return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(text), null, DataProtectionScope.CurrentUser));
            }
            catch (Exception)
            {
                return text;
            }
        }

        /// <summary>
        /// The store that holds "VTX": the application's store when the app runs deployed with an
        /// activation context, else the assembly's, as startup reads it.
        /// </summary>
        public static IsolatedStorageFile GetUserStore()
        {
            return AppDomain.CurrentDomain.ActivationContext != null ? IsolatedStorageFile.GetUserStoreForApplication() : IsolatedStorageFile.GetUserStoreForAssembly();
        }

        /// <summary>
        /// The application's own API header, the same before and after login, from App.config.
        /// </summary>
        public static AuthenticationHeaderValue GetAuthHeader()
        {
            return new AuthenticationHeaderValue(ConfigurationManager.AppSettings["APIAuthScheme"], ConfigurationManager.AppSettings["APIAuthKey"]);
        }

        /// <summary>
        /// ApplicationData\JalroRio, where POXUploadProcessing writes its files and the log is kept.
        /// </summary>
        public static string GetApplicationTempPath()
        {
            string path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\JalroRio";
            Directory.CreateDirectory(path);
            return path;
        }

        public static string GetExecutingDirectoryName()
        {
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        public static void CreateLogFile()
        {
            using (File.Open(LogFile, FileMode.OpenOrCreate))
            {
            }
        }

        public static void LogActivity(string activity)
        {
            File.AppendAllText(LogFile, DateTime.Now.ToString() + "   " + activity + Environment.NewLine);
        }

        public static void LogLineBreak()
        {
            File.AppendAllText(LogFile, new string('-', 80) + Environment.NewLine);
        }

        /// <summary>
        /// Sends the day's log to the API. A failure to send is logged, so the crash window can
        /// still end the process.
        /// </summary>
        public static void SendErrorReport()
        {
            try
            {
                var report = new
                {
                    CustomerID = LoginDetails.CustomerID,
                    ApplicationVersion = Convert.ToString(LoginDetails.APPVersion),
                    Log = File.Exists(LogFile) ? File.ReadAllText(LogFile) : string.Empty,
                };
                HttpClient client = new HttpClient();
                client.DefaultRequestHeaders.Authorization = GetAuthHeader();
                StringContent content = new StringContent(JsonConvert.SerializeObject(report), Encoding.UTF8, "application/json");
                client.PostAsync(LoginDetails.APIBaseURL + "/api/app/SendErrorReport", content).Result.EnsureSuccessStatusCode();
            }
            catch (Exception ex)
            {
                LogActivity("Error report not sent: " + ex.Message);
            }
        }
    }
}
