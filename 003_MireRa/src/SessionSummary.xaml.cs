/*
 * Shows the pulse-oximetry sessions of one reading in a grid and lets the user open or download a
 * report for a session, view its raw data, go back to the patient list or log out. On load the
 * window starts auto log-off and runs backgroundWorker1, which fetches the sessions from the API,
 * turns each into a display row in dtSource with its lock state and tooltips, and binds the grid
 * when done. A report button first tries to show the report in frmPDFViewer. If that throws, the
 * button stores the report kind, session and hour in fields, shows a waiting overlay and runs
 * backgroundWorkerSummaryReport, whose completed handler offers to save the downloaded PDF.
 * ExitApplication decides what closing means: true asks before ending the whole process, while the
 * navigation paths set it to false so the window closes quietly.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Windows;
using System.Windows.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using AxAcroPDFLib;
using System.IO;
using System.ComponentModel;
using MireRa.Class;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for SessionSummary.xaml
    /// </summary>
    public partial class SessionSummary : Window
    {
        #region Class Properties
        /// <summary>
        /// True means closing the window ends the process after a confirmation. The log-off, logout
        /// and patient-list paths set it to false before calling Close, and the completed report
        /// handler sets it back to true.
        /// </summary>
        private bool ExitApplication = true;
        BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        /// <summary>
        /// Written by backgroundWorkerSummaryReport_DoWork and read by its completed handler, which
        /// writes the body to disk. It is the only channel between the two, so a new download
        /// replaces the previous response.
        /// </summary>
        HttpResponseMessage responseSummaryReport = new HttpResponseMessage();
        BackgroundWorker backgroundWorkerSummaryReport = new BackgroundWorker();
        /// <summary>
        /// Filled on the worker thread by backgroundWorker1_DoWork and bound to the grid in its
        /// completed handler. btnSessionData_Click later looks rows up in it by SessionID.
        /// </summary>
        private DataTable dtSource = new DataTable();
        /// <summary>
        /// ReadingID is not assigned in this class, so it must hold the reading before
        /// Window_Loaded starts the first request. SelectdSessionID and Report are set by the
        /// report buttons and read by both halves of the report worker.
        /// </summary>
        public string ReadingID, SelectdSessionID, Report;
        /// <summary>
        /// Set only on the hourly-report path from the clicked ucButtonComboBox. It goes into the
        /// request and the file name, for example 3 gives "&amp;profoxHour=3" and
        /// "ProfoxPOX3HourlyReport_…".
        /// </summary>
        public int ProfoxHour;
        #endregion Class Properties

        #region Class Constructor
        public SessionSummary()
        {
            InitializeComponent();
            ShowInTaskbar = true;
            Application.Current.MainWindow = this;
            CustomerName.Content = LoginDetails.CustomerName;
            CompanyName.Content = LoginDetails.CompanyName;
            // Users whose current role is 2, 4 or 8 see no edition label. For everyone else the
            // patient's RoleID picks the text: 16 gives "Office Plus Edition" and any other value
            // gives "Standard Edition".
            if (LoginDetails.CurrentRoleID == 2 || LoginDetails.CurrentRoleID == 4 || LoginDetails.CurrentRoleID == 8)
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
            Title = LoginDetails.ApplicationTitle;
            patientReadingID.Content = PatientDetails.ReadingID;
            patientName.Content = PatientDetails.Patient_Name;
           
        }
        #endregion Class Constructor

        #region Windows Events
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs here and not in the constructor because WindowInteropHelper.Handle only has a
            // window handle once the window source exists. Earlier, HwndSource.FromHwnd would get
            // no source to hook.
            InitializeAutoLogoffFeature();
            ExitApplication = true;
            if (LoginDetails.MaximizeWindow == 1)
                WindowState = WindowState.Maximized;
            else
            {
                Height = LoginDetails.WindowHeight;
                Width = LoginDetails.WindowWidth;
            }
            dgv_SessionSummary.Visibility = Visibility.Hidden;
            Loader_Main.Visibility = Visibility.Visible;
            RectReport.Visibility = Visibility.Hidden;
            lblWaiting.Visibility = Visibility.Hidden;
            Loader.Visibility = Visibility.Hidden;
            // Handlers are attached on each Loaded event. After that the session worker starts at
            // once, while the report worker only starts from a report button.
            backgroundWorkerSummaryReport.DoWork += new DoWorkEventHandler(backgroundWorkerSummaryReport_DoWork);
            backgroundWorkerSummaryReport.RunWorkerCompleted += new RunWorkerCompletedEventHandler(backgroundWorkerSummaryReport_RunWorkerCompleted);
            backgroundWorker1.DoWork += new DoWorkEventHandler(backgroundWorker1_DoWork);
            backgroundWorker1.RunWorkerCompleted += new RunWorkerCompletedEventHandler(backgroundWorker1_RunWorkerCompleted);
            // ReportProgress at the end of DoWork throws InvalidOperationException unless
            // WorkerReportsProgress is true, so this has to be set before RunWorkerAsync.
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;
            backgroundWorker1.RunWorkerAsync();
        }
        private void Window_SourceInitialized(object sender, System.EventArgs e)
        {
        }
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Navigation and log-off set ExitApplication to false, so only a close by the user
            // reaches the prompt. Confirming (WindowResult 1) ends the process with exit code 0,
            // and any other answer cancels the close.
            if (ExitApplication)
            {
                ErrorInfoWindow cw = new ErrorInfoWindow();
                cw.Owner = this;
                cw.Message = "Are you sure you want to close the application?";
                cw.Header = "Close";
                cw.WindowType = 1;
                cw.ShowDialog();
                if (cw.WindowResult == 1)
                    System.Environment.Exit(0);
                else
                    e.Cancel = true;
            }
            else
            {
                // AutoLogOffHelper.ForceAutoLogOffEvent is reached through the type name, so it is
                // static. Removing the handler stops a closed, hidden window from still reacting
                // to a later log-off.
                MireRa.Class.AutoLogOffHelper.ForceAutoLogOffEvent -= new MireRa.Class.AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }

        }
        #endregion Windows Events

        #region AutoLogoffFeature
        private void InitializeAutoLogoffFeature()
        {
            var source = System.Windows.Interop.HwndSource.FromHwnd(new System.Windows.Interop.WindowInteropHelper(this).Handle);
            // The window procedure of this window is hooked to Common.CallBackMethod. LogOffTime
            // is then set before the event is subscribed and StartAutoLogoffOption is called.
            source.AddHook(new System.Windows.Interop.HwndSourceHook(MireRa.Class.Common.CallBackMethod));
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            AutoLogOffHelper.ForceAutoLogOffEvent += new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            AutoLogOffHelper.StartAutoLogoffOption();
        }
        private void AutoLogOffEvent()
        {
            LogOffWarning lw = new LogOffWarning();
            // The owner is set only when the string form of the current main window differs from
            // "MireRa.LogOffWarning".
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                lw.Owner = this;
            lw.ShowDialog();
            // A WindowResult of 0 logs the user off. The window size and state are saved into
            // LoginDetails so the Login window can reuse them. ExitApplication is cleared first so
            // that Close skips the exit prompt and unsubscribes from the log-off event.
            if (lw.WindowResult == 0)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = ActualHeight;
                    LoginDetails.WindowWidth = ActualWidth;
                }
                Login loginWindow = new Login();
                loginWindow.Show();
                this.Visibility = System.Windows.Visibility.Hidden;
                Close();
            }

        }
        #endregion AutoLogoffFeature

        #region View Reports
        private void btnSummaryReport_Click(object sender, RoutedEventArgs e)
        {
            // The session ID comes from the clicked button's Tag. Any exception in this block,
            // from the viewer or from reading the Tag, sends the click down the download path
            // instead.
            try
            {
                AxAcroPDFLib.AxAcroPDF pdfViewer1 = new AxAcroPDFLib.AxAcroPDF();
                frmPDFViewer fpdf = new frmPDFViewer();
                Button clickedButton = sender as Button;
                fpdf.SessionID = clickedButton.Tag.ToString();
                fpdf.ReadingID = ReadingID;
                fpdf.Report = "Summary";
                fpdf.ShowDialog();
            }
            catch (Exception)
            {
                // The patient-list button and the grid stay disabled until
                // backgroundWorkerSummaryReport_RunWorkerCompleted enables them again. The report
                // kind and session are stored in fields because DoWork takes no argument here.
                btnPatientList.IsEnabled = false;
                dgv_SessionSummary.IsEnabled = false;
                Button clickedButton = sender as Button;
                this.SelectdSessionID = clickedButton.Tag.ToString();
                Report = "Summary";
                lblWaiting.Content = "Generating Oximetry Summary Report";
                RectReport.Visibility = System.Windows.Visibility.Visible;
                lblWaiting.Visibility = Visibility.Visible;
                Loader.Visibility = System.Windows.Visibility.Visible;
                this.backgroundWorkerSummaryReport.WorkerSupportsCancellation = true;
                this.backgroundWorkerSummaryReport.WorkerReportsProgress = true;
                this.backgroundWorkerSummaryReport.RunWorkerAsync();
            }
        }
        private void btnDetailReport_Click(object sender, RoutedEventArgs e)
        {
            // For DeviceID "21" the detail report is refused with a message, and neither the
            // viewer nor the download is tried.
            if (PatientDetails.DeviceID == "21")
            {
                MireRa.ErrorInfoWindow cw = new MireRa.ErrorInfoWindow();
                cw.Owner = this;
                cw.Header = "Error";
                cw.Message = "Pulse Oximetry JalroRio Detail Report Not Available for VPOD Dream Data uploads";
                cw.WindowType = 0;
                cw.ShowDialog();
            }
            else
            {
                try
                {
                    AxAcroPDFLib.AxAcroPDF pdfViewer1 = new AxAcroPDFLib.AxAcroPDF();
                    frmPDFViewer fpdf = new frmPDFViewer();
                    Button clickedButton = sender as Button;
                    fpdf.SessionID = clickedButton.Tag.ToString();
                    fpdf.ReadingID = ReadingID;
                    fpdf.Report = "Detail";
                    fpdf.ShowDialog();
                }
                catch (Exception)
                {
                    btnPatientList.IsEnabled = false;
                    dgv_SessionSummary.IsEnabled = false;
                    Button clickedButton = sender as Button;
                    this.SelectdSessionID = clickedButton.Tag.ToString();
                    Report = "Detail";
                    lblWaiting.Content = "Generating Oximetry Detail Report";
                    RectReport.Visibility = System.Windows.Visibility.Visible;
                    lblWaiting.Visibility = Visibility.Visible;
                    Loader.Visibility = System.Windows.Visibility.Visible;
                    this.backgroundWorkerSummaryReport.WorkerSupportsCancellation = true;
                    this.backgroundWorkerSummaryReport.WorkerReportsProgress = true;
                    this.backgroundWorkerSummaryReport.RunWorkerAsync();
                }
            }
        }
        private void btnProfoxDetailReport_Click(object sender, RoutedEventArgs e)
        {
            // Same flow as the detail button, but with the report reference "ProfoxPOXDetail" and
            // a separate message for DeviceID "21".
            if (PatientDetails.DeviceID == "21")
            {
                MireRa.ErrorInfoWindow cw = new MireRa.ErrorInfoWindow();
                cw.Owner = this;
                cw.Header = "Error";
                cw.Message = "Profox Detail Report Not Available for VPOD Dream Data uploads";
                cw.WindowType = 0;
                cw.ShowDialog();
            }
            else
            {
                try
                {
                    AxAcroPDFLib.AxAcroPDF pdfViewer1 = new AxAcroPDFLib.AxAcroPDF();
                    frmPDFViewer fpdf = new frmPDFViewer();
                    Button clickedButton = sender as Button;
                    fpdf.SessionID = clickedButton.Tag.ToString();
                    fpdf.ReadingID = ReadingID;
                    fpdf.Report = "ProfoxPOXDetail";
                    fpdf.ShowDialog();
                }
                catch (Exception)
                {
                    btnPatientList.IsEnabled = false;
                    dgv_SessionSummary.IsEnabled = false;
                    Button clickedButton = sender as Button;
                    this.SelectdSessionID = clickedButton.Tag.ToString();
                    Report = "ProfoxPOXDetail";
                    lblWaiting.Content = "Generating Profox Detail Report";
                    RectReport.Visibility = System.Windows.Visibility.Visible;
                    lblWaiting.Visibility = Visibility.Visible;
                    Loader.Visibility = System.Windows.Visibility.Visible;
                    this.backgroundWorkerSummaryReport.WorkerSupportsCancellation = true;
                    this.backgroundWorkerSummaryReport.WorkerReportsProgress = true;
                    this.backgroundWorkerSummaryReport.RunWorkerAsync();
                }
            }
        }
        /// <summary>
        /// Unlike the other report buttons, the sender here is a ucButtonComboBox, which also
        /// supplies the hour passed as ProfoxHour.
        /// </summary>
        public void ButtonComboBox_Click(object sender, RoutedEventArgs e)
        {
            if (PatientDetails.DeviceID == "21")
            {
                MireRa.ErrorInfoWindow cw = new MireRa.ErrorInfoWindow();
                cw.Owner = this; 
                cw.Header = "Error";
                cw.Message = "Profox Detail Report Not Available for VPOD Dream Data uploads";
                cw.WindowType = 0;
                cw.ShowDialog();
            }
            else
            {
                try
                {
                    AxAcroPDFLib.AxAcroPDF pdfViewer1 = new AxAcroPDFLib.AxAcroPDF();
                    frmPDFViewer fpdf = new frmPDFViewer();
                    ucButtonComboBox clickedButton = sender as ucButtonComboBox;
                    fpdf.SessionID = clickedButton.Tag.ToString();
                    fpdf.ReadingID = ReadingID;
                    fpdf.Report = "ProfoxPOXHourly";
                    fpdf.ProfoxHour = clickedButton.ProfoxHours;
                    fpdf.ShowDialog();
                }
                catch (Exception)
                {
                    btnPatientList.IsEnabled = false;
                    dgv_SessionSummary.IsEnabled = false;
                    ucButtonComboBox clickedButton = sender as ucButtonComboBox;
                    // ProfoxHour is stored before the worker starts because DoWork adds it to the
                    // query and the completed handler adds it to the file name. For example hour 2
                    // shows "Generating Profox 2 Hourly Report".
                    this.ProfoxHour = clickedButton.ProfoxHours;
                    this.SelectdSessionID = clickedButton.Tag.ToString();
                    Report = "ProfoxPOXHourly";
                    lblWaiting.Content = "Generating Profox " + this.ProfoxHour + " Hourly Report";
                    RectReport.Visibility = System.Windows.Visibility.Visible;
                    lblWaiting.Visibility = Visibility.Visible;
                    Loader.Visibility = System.Windows.Visibility.Visible;
                    this.backgroundWorkerSummaryReport.WorkerSupportsCancellation = true;
                    this.backgroundWorkerSummaryReport.WorkerReportsProgress = true;
                    this.backgroundWorkerSummaryReport.RunWorkerAsync();
                }
            }
        }
        #endregion View Reports 

        #region View Session Data
        /// <summary>
        /// The grid rows keep their ShowReport value and tooltips, and this handler does not check
        /// them. It opens SessionData modally with the session, the reading and the end time.
        /// </summary>
        private void btnSessionData_Click(object sender, RoutedEventArgs e)
        {
            ExitApplication = true;
            SessionData sessionData = new SessionData();
            sessionData.Owner = this;
            Button clickedButton = sender as Button;
            sessionData.SessionID = clickedButton.Tag.ToString();

            sessionData.ReadingID = ReadingID;
            // Builds a filter such as "SessionID=12" from the Tag, takes the first matching row in
            // dtSource and passes its SessionEndTime. That value is already the string formatted
            // in backgroundWorker1_DoWork.
            sessionData.strSessionEndTime = dtSource.Select("SessionID=" + clickedButton.Tag)[0]["SessionEndTime"].ToString();
            
            sessionData.ShowDialog();
        }
        #endregion View Session Data

        #region View PatientList 
        private void btnPatinetList_Click(object sender, RoutedEventArgs e)
        {
            // ExitApplication is cleared so that Close does not prompt, and the size and state are
            // stored for the next window. The window is hidden before Close so it disappears as
            // soon as PatientSelection is shown.
            ExitApplication = false;
            if (WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = ActualHeight;
                LoginDetails.WindowWidth = ActualWidth;
            }
            PatientSelection ps = new PatientSelection();
            ps.Owner = ParentWindow.ParentScreen;
            ps.Show();
            this.Visibility = System.Windows.Visibility.Hidden;
            Close();
        }
        #endregion View PatientList 

        #region Logout 
        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow cw = new ErrorInfoWindow();
            cw.Owner = this;
            cw.Message = "Are you sure you want to Logout?";
            cw.Header = "Logout";
            cw.WindowType = 1;
            cw.ShowDialog();
            // Logout happens only when the user confirms with WindowResult 1. It then follows the
            // same save-size, show-Login, hide and close order as the log-off path.
            if (cw.WindowResult == 1)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = ActualHeight;
                    LoginDetails.WindowWidth = ActualWidth;
                }
                Login loginWindow = new Login();
                loginWindow.Owner = ParentWindow.ParentScreen;
                loginWindow.Show();
                this.Visibility = System.Windows.Visibility.Hidden;
                Close();
            }

        }
        #endregion Logout 

        #region BackgroundWorkerMethod
        /// <summary>
        /// Runs on a worker thread, so the blocking .Result calls hold that thread and not the UI.
        /// Exceptions end up in e.Error of the completed handler.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            DataSet dsSource = new DataSet();
            HttpClient client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            // A new HttpClient is created for each call, and Common.GetAuthHeader supplies the
            // authorization for it.
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/GetPOXSessionSummary?readingID=" + this.ReadingID ).Result;
            response.EnsureSuccessStatusCode();
            if (response.StatusCode == HttpStatusCode.OK)
            {
                string PostResultGeneratePayLoad = response.Content.ReadAsStringAsync().Result;
                // Newtonsoft's DataSet conversion turns each property of the JSON object into a
                // table. The session rows are expected in the second table.
                dsSource = (DataSet)JObject.Parse(PostResultGeneratePayLoad).ToObject(typeof(DataSet));
            }
            // Each column is added by name only, so its type is string. All values, including
            // times and flags, are stored as text.
            dtSource.Columns.Add("SessionID");
            dtSource.Columns.Add("SessionStartTime");
            dtSource.Columns.Add("SessionEndTime");
            dtSource.Columns.Add("SessionDuration");
            dtSource.Columns.Add("TestCondition");
            dtSource.Columns.Add("ShowReport");
            dtSource.Columns.Add("SessionDataTooltip");
            dtSource.Columns.Add("DetailReportTooltip");
            dtSource.Columns.Add("ProfoxDetailReportTooltip");
            dtSource.Columns.Add("ProfoxHourlyReportTooltip");
            dtSource.Columns.Add("SummaryReportTooltip");
            // Session rows are read from table 1 of the response, and table 0 is not used. If the
            // call returned one table, the loop never runs and the grid is bound with no rows. A
            // call that was not OK ends here, and the completed handler shows the error.
            for (int i = 1; i < dsSource.Tables.Count; i++)
            {
                DataTable dt = new DataTable();
                dt = dsSource.Tables[1];
                for (int j = 0; j < dt.Rows.Count; j++)
                {
                    DataRow dr = dt.Rows[j];
                    DataRow r = dtSource.NewRow();
                    r["SessionID"] = dr["SessionID"].ToString();
                    // Escaping the slashes keeps a literal "/" whatever the current culture's date
                    // separator is. The result is month/day/year with 24-hour time.
                    r["SessionStartTime"] = Convert.ToDateTime(dr["SessionStartTime"].ToString()).ToString("MM\\/dd\\/yyyy HH:mm:ss");
                    r["SessionEndTime"] = Convert.ToDateTime(dr["SessionEndTime"].ToString()).ToString("MM\\/dd\\/yyyy HH:mm:ss");
                    r["SessionDuration"] = dr["SessionDuration"].ToString();
                     // With no O2FlowRate the condition is the description alone. Otherwise it
                     // becomes "description at flow text". When O2FlowRate equals 421 the text is
                     // taken from OtherFio2LPM, and for any other value from O2FlowRateDesc.
                     if (dr["O2FlowRate"] != System.DBNull.Value)
                    {
                        r["TestCondition"] = Convert.ToString(dr["TestConditionDesc"]) + " at " + ((Convert.ToInt32(dr["O2FlowRate"]) == 421) ? Convert.ToString(dr["OtherFio2LPM"]) : Convert.ToString(dr["O2FlowRateDesc"]));
                    }
                    else
                        r["TestCondition"] = Convert.ToString(dr["TestConditionDesc"]);
                    r["SummaryReportTooltip"] = "Select to view Pulse Oximetry Summary Report";
                    r["DetailReportTooltip"] = "Select to view Pulse Oximetry JalroRio Detail Report";
                    r["ProfoxDetailReportTooltip"] = "Select to view Profox Detail Report";
                    r["ProfoxHourlyReportTooltip"] = "Select to view Profox Hourly Report";
                    r["SessionDataTooltip"] = "Select to view the unprocessed data for this session";
                    // ShowReport "1" unlocks the row. It is granted by patient role 16, by current
                    // role 8 or 2, or when RxStatusID is 1601, 1603 or 1604, AOBReceived is 5601
                    // or 5603, and SessionStatus is not 2252. The checks run in that order.
                    if (PatientDetails.RoleID == 16)//Office Plus Edition
                        r["ShowReport"] = "1";
                    else if (LoginDetails.CurrentRoleID == 8)
                        r["ShowReport"] = "1";
                    else if (LoginDetails.CurrentRoleID == 2)
                        r["ShowReport"] = "1";
                    else if ((dr["RxStatusID"].ToString() == "1601" || dr["RxStatusID"].ToString() == "1603" || dr["RxStatusID"].ToString() == "1604") && (dr["AOBReceived"].ToString() == "5601" || dr["AOBReceived"].ToString() == "5603") && dr["SessionStatus"].ToString() != "2252")
                        r["ShowReport"] = "1";
                    else
                    {
                        // For a locked row the tooltips explain why. SessionStatus "2252" cites
                        // the row's Reason text, and anything else cites a missing Rx or AOB. For
                        // example, a role 4 user with RxStatusID 1603, AOBReceived 5601 and
                        // SessionStatus 2252 gets the Reason-based tooltips.
                        r["ShowReport"] = "0";
                        if (dr["SessionStatus"].ToString() == 2252.ToString())
                        {
                            r["DetailReportTooltip"] = "Pulse Oximetry JalroRio Detail Report view locked due to invalid session " + dr["Reason"].ToString() + "."; ;
                            r["SummaryReportTooltip"] = "Pulse Oximetry Summary Report view locked due to invalid session " + dr["Reason"].ToString() + "."; ;
                            r["SessionDataTooltip"] = "Session Data view locked due to invalid session  " + dr["Reason"].ToString() + ".";
                            r["ProfoxDetailReportTooltip"] = "Profox Detail Report view locked due to invalid session  " + dr["Reason"].ToString() + ".";
                            r["ProfoxHourlyReportTooltip"] = "Profox Hourly Report view locked due to invalid session  " + dr["Reason"].ToString() + ".";

                        }
                        else
                        {
                            r["DetailReportTooltip"] = "Pulse Oximetry JalroRio Detail Report view locked due to missing Rx and/or AOB.";
                            r["SummaryReportTooltip"] = "Pulse Oximetry Summary Report view locked due to missing Rx and/or AOB.";
                            r["SessionDataTooltip"] = "Session Data view locked due to missing Rx and/or AOB.";
                            r["ProfoxDetailReportTooltip"] = "Profox Detail Report view locked due to missing Rx and/or AOB.";
                            r["ProfoxHourlyReportTooltip"] = "Profox Hourly Report view locked due to missing Rx and/or AOB.";
                        }
                    }
                    dtSource.Rows.Add(r);

                }

            }
            // No ProgressChanged handler is attached in this class, so this call has no visible
            // effect here.
            backgroundWorker1.ReportProgress(100);
        }
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // An error is shown, and the grid is still bound to dtSource with whatever rows were
            // added before the failure.
            if (e.Error != null)
                MessageBox.Show(e.Error.GetBaseException().Message, "Error");
            dgv_SessionSummary.Visibility = Visibility.Visible;
            Loader_Main.Visibility = Visibility.Hidden;
            dgv_SessionSummary.Visibility = Visibility.Visible;
            dgv_SessionSummary.ItemsSource = dtSource.DefaultView;
            // For DeviceID "21" the second, third and fourth grid columns are collapsed.
            if (PatientDetails.DeviceID == "21")
            {
                dgv_SessionSummary.Columns[1].Visibility = Visibility.Collapsed;
                dgv_SessionSummary.Columns[2].Visibility = Visibility.Collapsed;
                dgv_SessionSummary.Columns[3].Visibility = Visibility.Collapsed;
            }
            Loader_Main.Visibility = Visibility.Hidden;
        }
        #endregion BackgroundWorkerMethod 

        #region backgroundWorkerSummaryReport
        private void backgroundWorkerSummaryReport_DoWork(object sender, DoWorkEventArgs e)
        {
            HttpClient client = new HttpClient();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            // Report picks the reportReference in the query. "Detail" maps to POXDetail, the two
            // Profox values pass through, and hourly also adds profoxHour. Anything else is the
            // summary, which uses POXSummaryVPODDream for DeviceID "21" and POXSummary otherwise.
            if (Report == "Detail")
            {
                responseSummaryReport = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SelectdSessionID + "&reportReference=POXDetail").Result;
            }
            else if (Report == "ProfoxPOXDetail")
            {
                responseSummaryReport = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SelectdSessionID + "&reportReference=ProfoxPOXDetail").Result;
            }
            else if (Report == "ProfoxPOXHourly")
            {
                responseSummaryReport = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SelectdSessionID + "&reportReference=ProfoxPOXHourly&profoxHour=" + this.ProfoxHour).Result;
            }
            else
            {
                if (PatientDetails.DeviceID == "21")
                    responseSummaryReport = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SelectdSessionID + "&reportReference=POXSummaryVPODDream").Result;
                else
                    responseSummaryReport = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SelectdSessionID + "&reportReference=POXSummary").Result;
            }
            // A non-success status throws here, so the completed handler sees it as e.Error and
            // never touches the body. The response itself stays in responseSummaryReport.
            responseSummaryReport.EnsureSuccessStatusCode();
            backgroundWorkerSummaryReport.ReportProgress(100);
        }
        /// <summary>
        /// Runs on the UI thread because the worker was started from a UI event, so it can touch
        /// controls and show dialogs. It always hides the overlay first, whatever the outcome.
        /// </summary>
        private void backgroundWorkerSummaryReport_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            RectReport.Visibility = System.Windows.Visibility.Hidden;
            lblWaiting.Visibility = Visibility.Hidden;
            Loader.Visibility = System.Windows.Visibility.Hidden;
            System.Windows.Forms.SaveFileDialog saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            if (Report == "Detail")
            {
                // The default name combines the report kind, the reading, the session and the
                // current time. For example a detail report at 14:05:09 ends in "_140509.pdf".
                saveFileDialog1.FileName = "POXDetailReport_" + ReadingID + "_" + SelectdSessionID + "_" + DateTime.Now.ToString("HHmmss") + ".pdf";
            }
            else if(Report == "ProfoxPOXDetail")
            {
                saveFileDialog1.FileName = "ProfoxPOXDetailReport_" + ReadingID + "_" + SelectdSessionID + "_" + DateTime.Now.ToString("HHmmss") + ".pdf";
            }
            else if (Report == "ProfoxPOXHourly")
            {
                saveFileDialog1.FileName = "ProfoxPOX" + this.ProfoxHour + "HourlyReport_" + ReadingID + "_" + SelectdSessionID + "_" + DateTime.Now.ToString("HHmmss") + ".pdf";
            }
            else
            {
                saveFileDialog1.FileName = "POXSummaryReport_" + ReadingID + "_" + SelectdSessionID + "_" + DateTime.Now.ToString("HHmmss") + ".pdf";
            }
            // A WinForms SaveFileDialog is used from WPF. The filter and DefaultExt make sure a
            // name typed without an extension is saved as .pdf.
            saveFileDialog1.Filter = "Files(*.pdf)|*.pdf";
            saveFileDialog1.AddExtension = true;
            saveFileDialog1.DefaultExt = ".pdf";
            // A failed request is shown and nothing is saved. If the dialog is cancelled, the
            // downloaded report is dropped without being written.
            if (e.Error != null)
            {
                MireRa.ErrorInfoWindow cw1 = new MireRa.ErrorInfoWindow();
                cw1.Owner = this;
                cw1.Header = "Error";
                cw1.Message = "Something Went Wrong." + Environment.NewLine + e.Error.GetBaseException().Message;
                cw1.WindowType = 0;
                cw1.ShowDialog();
            }
            else if (saveFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                try
                {
                    // fileSaved keeps the "saved at" question from appearing after a failed write,
                    // whose error has already been shown by the inner catch.
                    bool fileSaved = true;
                    try
                    {
                        // The PDF bytes are read from the response kept by DoWork and written over
                        // any existing file at the chosen path.
                        File.WriteAllBytes(saveFileDialog1.FileName, responseSummaryReport.Content.ReadAsByteArrayAsync().Result);
                    }
                    catch (Exception ex)
                    {
                        fileSaved = false;
                        MireRa.ErrorInfoWindow cw1 = new MireRa.ErrorInfoWindow();
                        cw1.Owner = this;
                        cw1.Header = "Error";
                        cw1.Message = "Something Went Wrong. Unable to Save file." + Environment.NewLine + ex.Message;
                        cw1.WindowType = 0;
                        cw1.ShowDialog();
                    }


                    if (fileSaved)
                    {
                        MireRa.ErrorInfoWindow cw = new MireRa.ErrorInfoWindow();
                        cw.Owner = this;
                        cw.Message = "Summary Report is saved at " + saveFileDialog1.FileName + Environment.NewLine + "Do you want to open it?";
                        cw.Header = "Summary Report : Reading ID - " + this.ReadingID; ;
                        cw.WindowType = 1;
                        cw.ShowDialog();
                        if (cw.WindowResult == 1)
                        {
                            // Process.Start opens the file with the application set for .pdf
                            // files. If that fails, the outer catch reports the error together
                            // with the path where the file was saved.
                            Process.Start(saveFileDialog1.FileName);
                        }
                    }
                }
                catch
                {
                    MireRa.ErrorInfoWindow cw1 = new MireRa.ErrorInfoWindow();
                    cw1.Owner = this;
                    cw1.Header = "Error";
                    cw1.Message = "Something Went Wrong." + Environment.NewLine + "Summary Report is saved at " + saveFileDialog1.FileName;
                    cw1.WindowType = 0;
                    cw1.ShowDialog();
                }
            }

            // Runs after every outcome: error, cancelled dialog, saved or failed write. It
            // restores the close prompt and enables the controls that the report button disabled.
            ExitApplication = true;
            btnPatientList.IsEnabled = true;
            dgv_SessionSummary.IsEnabled = true;
        }
        #endregion backgroundWorkerSummaryReport
    }
}
