/*
 * Shows a summary of the oximetry sessions recorded by the device, lets the user adjust or drop
 * them, and uploads the chosen readings to the web API. On load it reads a session-info file and a
 * processed-readings file from the temp folder. A background worker then fetches the
 * test-condition and flow-rate choices and builds the grid on the UI thread, joining nearby
 * sessions and listing too-short ones separately. MergedSessionDisplayList ties each shown row
 * number back to the session-info lines it covers, and the upload click relies on it to pick which
 * readings go into one JSON payload in PostDataGlobal, which a second worker posts. Every way out
 * of the window clears ExitApplication first, so the closing handler asks to end the process only
 * when the window is closed some other way.
 */
using FontAwesome.WPF;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using MireRa.Class;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for ProvisionalSessionSummary.xaml
    /// </summary>
    public partial class ProvisionalSessionSummary : Window
    {
        #region Variable declaration
        /// <summary>
        /// Lookup tables from the API. Table 0 feeds the test-condition combo boxes and table 1 the
        /// O2 flow-rate combo boxes, each row read through its "Text" and "Value" columns.
        /// </summary>
        private DataSet dsComboBoxSource;
        /// <summary>
        /// Copied from PatientDetails on load, sent in the upload payload and handed to the result
        /// window after a successful upload.
        /// </summary>
        public string ReadingID = "";
        /// <summary>
        /// Filled during the upload click from the header line of the session-info file. It stays
        /// empty when that line has fewer than four comma-separated fields.
        /// </summary>
        public string HardwareSerialNumber = "";
        string BasePath = "";
        string strProcessedFile = "";
        string strSessionInfoFile = "";
        /// <summary>
        /// One reading per line, space-separated. A first token of "1" starts a new session, so
        /// counting those lines numbers the sessions 1, 2, 3 in file order, matching the
        /// session-info line numbers.
        /// </summary>
        List<string> FinalProcessedList = new List<string>();
        List<string> SessionInfoList = new List<string>();
        /// <summary>
        /// Serialized upload body. The upload click writes it on the UI thread just before starting
        /// the post worker, which only reads it.
        /// </summary>
        private StringBuilder PostDataGlobal = new StringBuilder();
        /// <summary>
        /// Entry n−1 holds the comma-joined session-info line numbers merged into shown row n, e.g.
        /// "1,2" when session 2 was joined to session 1. Rows are never renumbered after a
        /// deletion, so SN − 1 stays a valid index for every remaining row.
        /// </summary>
        List<string> MergedSessionDisplayList = new List<string>();
        /// <summary>
        /// Set only by the post worker. Its completion handler reads it to choose between moving to
        /// the result window and restoring the controls.
        /// </summary>
        public bool bUploadSuccess = false;
        /// <summary>
        /// True means the close did not come from a navigation handler and should ask before ending
        /// the process. Each navigation handler sets it to false before calling Close.
        /// </summary>
        private bool ExitApplication = true;
        /// <summary>
        /// Handlers for both workers are attached in Window_Loaded. The loading worker builds the
        /// grid, and the post worker sends PostDataGlobal.
        /// </summary>
        private readonly BackgroundWorker backgroundWorker_DataPost = new BackgroundWorker();
        private readonly BackgroundWorker backgroundWorker_Loading = new BackgroundWorker();
        #endregion

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        #region Constructor
        /// <summary>
        /// Registers this window as Application.Current.MainWindow, which AutoLogOffEvent later
        /// inspects. It also builds the two temp file paths that Window_Loaded reads, so both files
        /// must exist by the time the window loads. It ends any process named POXUploadProcessing
        /// through Common.
        /// </summary>
        public ProvisionalSessionSummary()
        {
            InitializeComponent();
            this.ShowInTaskbar = true;
            Application.Current.MainWindow = this;
            BasePath = Common.GetApplicationTempPath();
            strProcessedFile = BasePath + "\\ProcessedDataFile.txt";
            strSessionInfoFile = BasePath + "\\SessionInfo.txt";
            CustomerName.Content = MireRa.Class.LoginDetails.CustomerName;
            CompanyName.Content = MireRa.Class.LoginDetails.CompanyName;
            // The three listed roles see no edition label. For any other role the label follows
            // the patient's RoleID: OfficePlus gives "Office Plus Edition" and anything else
            // "Standard Edition".
            if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician) || MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.Technologist) || MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.SalesPortalAuthorizedDeviceSeller))
            {
                EditionName.Visibility = Visibility.Hidden;
            }
            else
            {
                if (MireRa.Class.PatientDetails.RoleID == Convert.ToInt32(RoleType.OfficePlus)) { EditionName.Content = "Office Plus Edition"; } else { EditionName.Content = "Standard Edition"; }
            }
            this.Title = MireRa.Class.LoginDetails.ApplicationTitle;
            footer.Content = MireRa.Class.LoginDetails.CopyRight;
            this.Title = MireRa.Class.LoginDetails.ApplicationTitle;
            patientReadingID.Content = MireRa.Class.PatientDetails.ReadingID;
            patientName.Content = MireRa.Class.PatientDetails.Patient_Name;
            Common.KillProcessByName("POXUploadProcessing");

        }
        #endregion
        /// <summary>
        /// The auto-logoff hook is installed here, not in the constructor, because it needs the
        /// native window handle, which exists only after the window has a source. Both temp files
        /// are read fully on the UI thread, and File.ReadAllLines throws if either is missing.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            InitializeAutoLogoffFeature();
            dtGVW_Main.Visibility = Visibility.Hidden;
            dtGVW_admin.Visibility = Visibility.Hidden;
            dtGVW_Invalid.Visibility = Visibility.Hidden;
            Border_dtGVW_Invalid.Visibility = Visibility.Hidden;

            // RunWorkerCompleted is raised back on the UI thread that started the worker, so its
            // handlers can touch controls directly.
            backgroundWorker_Loading.DoWork += backgroundWorker_Loading_DoWork;
            backgroundWorker_Loading.RunWorkerCompleted += backgroundWorker_Loading_RunWorkerCompleted;
            backgroundWorker_Loading.WorkerSupportsCancellation = true;
            backgroundWorker_Loading.WorkerReportsProgress = true;

            backgroundWorker_DataPost.DoWork += backgroundWorker1_DoWork;
            backgroundWorker_DataPost.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
            backgroundWorker_DataPost.WorkerSupportsCancellation = true;
            backgroundWorker_DataPost.WorkerReportsProgress = true;
            // Restores the size saved by the previous screen: maximized when MaximizeWindow is 1,
            // otherwise the stored height and width.
            if (MireRa.Class.LoginDetails.MaximizeWindow == 1)
                this.WindowState = System.Windows.WindowState.Maximized;
            else
            {
                this.Height = MireRa.Class.LoginDetails.WindowHeight;
                this.Width = MireRa.Class.LoginDetails.WindowWidth;
            }
            ReadingID = MireRa.Class.PatientDetails.ReadingID;
            FinalProcessedList = System.IO.File.ReadAllLines(strProcessedFile).ToList();
            SessionInfoList = System.IO.File.ReadAllLines(strSessionInfoFile).ToList();
            Loader.Visibility = Visibility.Visible;

            // Picks the visible grid by LoginDetails.RoleID. The loading work and later handlers
            // choose by CurrentRoleID, so both must name the same role for the visible grid to be
            // the one that gets filled.
            if (MireRa.Class.LoginDetails.RoleID == Convert.ToInt32(RoleType.OxymapTechnician))
            {
                dtGVW_admin.Visibility = Visibility.Visible;
                border_dtGVW_Admin.Visibility = Visibility.Visible;
                dtGVW_Main.Visibility = Visibility.Hidden;
                border_dtGVW_Main.Visibility = Visibility.Hidden;
            }
            else
            {
                dtGVW_admin.Visibility = Visibility.Hidden;
                border_dtGVW_Admin.Visibility = Visibility.Hidden;
                dtGVW_Main.Visibility = Visibility.Visible;
                border_dtGVW_Main.Visibility = Visibility.Visible;
            }
            // The loader stays visible until backgroundWorker_Loading_RunWorkerCompleted hides it.
            backgroundWorker_Loading.RunWorkerAsync();
        }

        /// <summary>
        /// Runs on the loading worker thread and blocks on .Result for the GET. For a 200 response,
        /// Newtonsoft turns the JSON object into a DataSet, with each top-level property becoming a
        /// table. Any other status throws HttpRequestException, which the worker's catch shows to
        /// the user. The grid is then never built, because the throw comes before the dispatcher
        /// call.
        /// </summary>
        private void BindDropDownLists()
        {
            dsComboBoxSource = new DataSet();
            var client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            response = client.GetAsync(MireRa.Class.LoginDetails.APIBaseURL + "/api/app/GetPOXTestConditionFIO2LPM").Result;
            if (response.StatusCode == HttpStatusCode.OK)
            {
                string responseData = response.Content.ReadAsStringAsync().Result;
                dsComboBoxSource = (DataSet)JObject.Parse(responseData).ToObject(typeof(DataSet));
            }
            else
            {
                throw new HttpRequestException("Something went wrong. Please try again after some time.");
            }
        }
        private void backgroundWorker_Loading_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // The lookup request runs here on the worker thread. The grids are then built on
                // the UI thread, and Invoke waits for them, so a failure in either reaches the catch
                // below and the loader hides only after the work is done.
                BindDropDownLists();
                this.Dispatcher.Invoke(
                 (Action)(() =>
                 {
                     // SessionCount is the row number given to each kept session and decides where
                     // its entry lands in MergedSessionDisplayList. errSN numbers the rows of the
                     // invalid-session table on its own.
                     int SessionCount = 1;
                     string currentMergedSessionCount = "";
                     int errSN = 1;
                     DataTable dtInvalidSessionDisplay = new DataTable();
                     dtInvalidSessionDisplay.Columns.Add("SN");
                     dtInvalidSessionDisplay.Columns.Add("StartTime");
                     dtInvalidSessionDisplay.Columns.Add("EndTime");
                     dtInvalidSessionDisplay.Columns.Add("Reason");

                     DataTable dtProvisionalSessionDisplay = new DataTable();
                     dtProvisionalSessionDisplay.Columns.Add("SN");
                     dtProvisionalSessionDisplay.Columns.Add("StartTime");
                     dtProvisionalSessionDisplay.Columns.Add("EndTime");
                     dtProvisionalSessionDisplay.Columns.Add("TestCondition");
                     dtProvisionalSessionDisplay.Columns.Add("O2FlowRate");
                     dtProvisionalSessionDisplay.Columns.Add("O2FlowRateVisibility");
                     dtProvisionalSessionDisplay.Columns.Add("TestConditionDesc");
                     dtProvisionalSessionDisplay.Columns.Add("IntervalBetweenSessions");
                     dtProvisionalSessionDisplay.Columns.Add("Duration");
                    for (int i = 1; i <= SessionInfoList.Count - 1; i++)
                     {

                         string ss = SessionInfoList[i];
                         DateTime StartTime = DateTime.ParseExact(ss.Substring(1, 19), @"MM\/dd\/yyyy HH:mm:ss", CultureInfo.InvariantCulture);
                         int TotalSeconds = Convert.ToInt32(ss.Substring(ss.IndexOf("#") + 1, ss.Length - ss.IndexOf("#") - 1)) * (PatientDetails.TimeBtwEachReadingSeconds);
                         DateTime EndTime = StartTime.AddSeconds(TotalSeconds - 1);
                         DataRow dr = dtProvisionalSessionDisplay.NewRow();
                         dr[0] = SessionCount.ToString();
                         dr[1] = StartTime.ToString();
                         dr[2] = EndTime.ToString();
                         // New rows default to the room-air test condition with an empty, hidden
                         // flow rate. The display pass below overrides these from PatientDetails
                         // when those values are set.
                         dr[3] = Convert.ToString(Convert.ToInt16(TestConditionType.OvernightonRoomAir));
                         dr[4] = "";
                         dr[5] = Visibility.Hidden;
                        // Only a session at least MinimumPOXSessionUploadDurationInSeconds long
                        // can start a row. Shorter ones go straight to the invalid table with no
                        // row number and no merge entry.
                        if (TotalSeconds >= PatientDetails.MinimumPOXSessionUploadDurationInSeconds)
                         {
                             currentMergedSessionCount = i.ToString();
                             // Scans the following lines while each starts strictly between 0 and
                             // 6960 seconds after the current EndTime. A joined line must be
                             // strictly longer than the minimum, while the first session only
                             // needs to equal it. Both joined and rejected lines bump i so the
                             // outer loop skips them, and a gap outside the range stops the scan.
                             // Example: 22:00:00 for 2880 s ends at 22:47:59; a next start at
                             // 23:00:00 is 721 s later, and its 3600 s bring the total to 6480 s,
                             // ending at 23:59:59 with merge list "1,2".
                             for (int j = i; j < SessionInfoList.Count - 1; j++)
                             {
                                 string ss1 = SessionInfoList[j + 1];
                                 int TotalSeconds2 = Convert.ToInt32(ss1.Substring(ss1.IndexOf("#") + 1, ss1.Length - ss1.IndexOf("#") - 1)) * (PatientDetails.TimeBtwEachReadingSeconds);
                                 DateTime StartTime2 = DateTime.ParseExact(ss1.Substring(1, 19), @"MM\/dd\/yyyy HH:mm:ss", CultureInfo.InvariantCulture);
                                 if ((StartTime2 - EndTime).TotalSeconds > 0 && (StartTime2 - EndTime).TotalSeconds < 6960)
                                 {
                                     if (TotalSeconds2 > PatientDetails.MinimumPOXSessionUploadDurationInSeconds)
                                     {
                                         TotalSeconds = TotalSeconds + TotalSeconds2;
                                         EndTime = StartTime2.AddSeconds(TotalSeconds2 - 1);
                                         dr[2] = EndTime.ToString();
                                         currentMergedSessionCount = currentMergedSessionCount + "," + (j + 1).ToString();
                                     }
                                     else
                                     {
                                         // A short line inside the merge range is listed as
                                         // invalid but does not move EndTime. The gap for the next
                                         // line is therefore still measured from the last joined
                                         // session's end.
                                         DateTime invalidEndSessionTime = StartTime2.AddSeconds(TotalSeconds2 - 1);
                                         DataRow drInvalidSessionList1 = dtInvalidSessionDisplay.NewRow();
                                         drInvalidSessionList1[0] = errSN;
                                         drInvalidSessionList1[1] = StartTime2.ToString();
                                         drInvalidSessionList1[2] = invalidEndSessionTime.ToString();
                                         drInvalidSessionList1[3] = "Insufficient data to produce a report";
                                         errSN++;
                                         dtInvalidSessionDisplay.Rows.Add(drInvalidSessionList1);
                                     }
                                     i++;
                                 }
                                 else
                                 {
                                     break;
                                 }
                             }
                             // Appended together with SessionCount++, so the entry index and the
                             // row number stay exactly one apart. The upload click depends on that
                             // pairing.
                             MergedSessionDisplayList.Add(currentMergedSessionCount);
                             currentMergedSessionCount = "";
                             SessionCount++;
                             if (TotalSeconds >= PatientDetails.MinimumPOXSessionUploadDurationInSeconds)
                             {
                                 dtProvisionalSessionDisplay.Rows.Add(dr);
                             }
                             else
                             {
                                 DataRow drInvalidSessionList = dtInvalidSessionDisplay.NewRow();
                                 drInvalidSessionList[0] = errSN;
                                 drInvalidSessionList[1] = Convert.ToDateTime(dr[1]).ToString(@"MM\/dd\/yyyy HH:mm:ss");
                                 drInvalidSessionList[2] = Convert.ToDateTime(dr[2]).ToString(@"MM\/dd\/yyyy HH:mm:ss"); ;
                                 drInvalidSessionList[3] = "Insufficient data to produce a report";
                                 errSN++;
                                 dtInvalidSessionDisplay.Rows.Add(drInvalidSessionList);
                             }
                         }
                         else
                         {
                             DataRow drInvalidSessionList = dtInvalidSessionDisplay.NewRow();
                             drInvalidSessionList[0] = errSN;
                             // dr holds times as DateTime.ToString() in the current culture.
                             // Convert.ToDateTime reads them back in that same culture before they
                             // are rewritten in the fixed MM/dd/yyyy HH:mm:ss form.
                             drInvalidSessionList[1] = Convert.ToDateTime(dr[1]).ToString(@"MM\/dd\/yyyy HH:mm:ss");
                             drInvalidSessionList[2] = Convert.ToDateTime(dr[2]).ToString(@"MM\/dd\/yyyy HH:mm:ss"); ;
                             drInvalidSessionList[3] = "Insufficient data to produce a report";
                             errSN++;
                             dtInvalidSessionDisplay.Rows.Add(drInvalidSessionList);
                         }
                     }
                     // Clears the grids' own item lists before ItemsSource is set, because WPF
                     // refuses an ItemsSource while Items still holds entries.
                     dtGVW_Main.Items.Clear();
                     dtGVW_admin.Items.Clear();
                     ObservableCollection<ProvsionalSessionGrid> collPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
                     List<comboBoxSource> TestConditinList = new List<comboBoxSource>();
                     List<comboBoxSource> TestConditinList1 = new List<comboBoxSource>();
                     // Combo lists are filled only for roles other than the technician, so
                     // technician rows get empty choice lists. Reading Tables[0] and Tables[1]
                     // requires the API to have returned at least two tables.
                     if (MireRa.Class.LoginDetails.CurrentRoleID != Convert.ToInt32(RoleType.OxymapTechnician))
                     {
                         foreach (DataRow idrow in dsComboBoxSource.Tables[0].Rows)
                         {
                             var comboBoxSource = new comboBoxSource();
                             comboBoxSource.Text = idrow["Text"].ToString();
                             comboBoxSource.Value = idrow["Value"].ToString();
                             TestConditinList.Add(comboBoxSource);
                         }
                         foreach (DataRow idrow in dsComboBoxSource.Tables[1].Rows)
                         {
                             var comboBoxSource = new comboBoxSource();
                             comboBoxSource.Text = idrow["Text"].ToString();
                             comboBoxSource.Value = idrow["Value"].ToString();
                             TestConditinList1.Add(comboBoxSource);
                         }
                     }
                     int minIntervalBetweenSessions = 0;
                     int minIntervalBetweenSessionsRowNumber = 0;
                     // Multi-night VO2 split, for the technician role with more than one kept row.
                     // Each row's gap from the previous row's end is stored, and the row after the
                     // largest gap is kept in minIntervalBetweenSessionsRowNumber. Example: gaps
                     // of 1800 s and 50000 s for rows 1 and 2 select row index 2. If no gap
                     // exceeds 0, the index stays 0.
                     if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician) && MireRa.Class.PatientDetails.MultiNightVO2 == 1 && dtProvisionalSessionDisplay.Rows.Count > 1)
                     {
                         for (int j = 0; j < dtProvisionalSessionDisplay.Rows.Count; j++)
                         {
                             if (j == 0)
                                 dtProvisionalSessionDisplay.Rows[j]["IntervalBetweenSessions"] = 0;
                             else
                             {
                                 var dtOne = Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[j-1]["EndTime"]);
                                 var dtTwo = Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[j]["StartTime"]);
                                 int IntervalBetweenSessions = Convert.ToInt32((dtTwo - dtOne).TotalSeconds);
                                 if(IntervalBetweenSessions> minIntervalBetweenSessions)
                                 {
                                     minIntervalBetweenSessions = IntervalBetweenSessions;
                                     minIntervalBetweenSessionsRowNumber = j;
                                 }
                                 dtProvisionalSessionDisplay.Rows[j]["IntervalBetweenSessions"] = IntervalBetweenSessions;
                             }
                         }
                     }
                     // Turns each kept row into a ProvsionalSessionGrid item. Duration is EndTime
                     // − StartTime, so a merged row's span includes the gaps between its parts.
                     // The 22:00:00–23:59:59 example shows 01:59:59 although its data is 6480 s.
                     // The hh format shows only the hours within a day.
                     for (int i = 0; i < dtProvisionalSessionDisplay.Rows.Count; i++)
                     {
                         ProvsionalSessionGrid psGrid = new ProvsionalSessionGrid();
                         psGrid.SN = dtProvisionalSessionDisplay.Rows[i]["SN"].ToString();
                         psGrid.StartTime = Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[i]["StartTime"]).ToString(@"MM\/dd\/yyyy HH:mm:ss");
                         psGrid.EndTime = Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[i]["EndTime"]).ToString(@"MM\/dd\/yyyy HH:mm:ss");
                         TimeSpan t = TimeSpan.FromSeconds((Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[i]["EndTime"]) - Convert.ToDateTime(dtProvisionalSessionDisplay.Rows[i]["StartTime"])).TotalSeconds);
                         psGrid.Duration = t.ToString(@"hh\:mm\:ss");
                        //VO2 Scenario
                        if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician) && MireRa.Class.PatientDetails.MultiNightVO2 == 1 && dtProvisionalSessionDisplay.Rows.Count > 1)
                         {
                             // Rows at or after the chosen index take the second-night condition
                             // and flow rate; earlier rows take the first-night ones. In both
                             // cases a non-null flow rate appends " at " and a rate text. That
                             // text comes from the matching Other… field when the rate converts to
                             // 421, and from the rate description otherwise.
                             if (i >= minIntervalBetweenSessionsRowNumber)
                             {
                                 if (PatientDetails.O2FlowRateSecondNight != null)
                                 {
                                     psGrid.TestConditionDesc = PatientDetails.TestConditionSecondNightDesc + " at " + (Convert.ToInt32(PatientDetails.O2FlowRateSecondNight) == 421 ? PatientDetails.OtherO2FlowRateSecondNight : PatientDetails.O2FlowRateSecondNightDesc);
                                 }
                                 else
                                 {
                                     psGrid.TestConditionDesc = PatientDetails.TestConditionSecondNightDesc;
                                 }
                                 psGrid.TestCondition = Convert.ToString(PatientDetails.TestConditionSecondNight);
                                 psGrid.O2FlowRate = Convert.ToString(PatientDetails.O2FlowRateSecondNight);
                             }
                             else
                             {
                                 if (PatientDetails.O2FlowRate != null)
                                 {
                                     psGrid.TestConditionDesc = PatientDetails.TestConditionDesc + " at " + (Convert.ToInt32(PatientDetails.O2FlowRate) == 421 ? PatientDetails.OtherO2FlowRate : PatientDetails.O2FlowRateDesc);

                                 }
                                 else
                                 {
                                     psGrid.TestConditionDesc = PatientDetails.TestConditionDesc;
                                 }
                                 psGrid.TestCondition = Convert.ToString(PatientDetails.TestCondition);
                                 psGrid.O2FlowRate = Convert.ToString(PatientDetails.O2FlowRate);
                             }
                         }
                         else
                         {
                             // Outside the VO2 split every row gets the same patient-level values.
                             // When PatientDetails.TestCondition or O2FlowRate is null, the row's
                             // defaults (room air and an empty rate) are used instead.
                             if (PatientDetails.O2FlowRate != null)
                             {
                                 psGrid.TestConditionDesc = PatientDetails.TestConditionDesc + " at " + (Convert.ToInt32(PatientDetails.O2FlowRate) == 421 ? PatientDetails.OtherO2FlowRate: PatientDetails.O2FlowRateDesc);

                             }
                             else
                             {
                                 psGrid.TestConditionDesc = PatientDetails.TestConditionDesc;
                             }
                             psGrid.TestCondition = (PatientDetails.TestCondition == null ? dtProvisionalSessionDisplay.Rows[i]["TestCondition"].ToString() : Convert.ToString(PatientDetails.TestCondition));
                             psGrid.O2FlowRate = (PatientDetails.O2FlowRate == null ? dtProvisionalSessionDisplay.Rows[i]["O2FlowRate"].ToString() : Convert.ToString(PatientDetails.O2FlowRate));
                         }
                         // Every row shares the same two list instances as its combo sources.
                         psGrid.TestConditionCombo = TestConditinList;
                         psGrid.O2FlowRateCombo = TestConditinList1;
                         // The flow-rate control is hidden only for room air. The test-condition
                         // handler keeps this rule when the user changes a row's condition.
                         if (psGrid.TestCondition != null && psGrid.TestCondition == Convert.ToString(Convert.ToInt16(TestConditionType.OvernightonRoomAir)))
                         {
                             psGrid.O2FlowRateVisibility = Visibility.Hidden;
                         }
                         else
                         {
                             psGrid.O2FlowRateVisibility = Visibility.Visible;
                         }
                         collPSGrid.Add(psGrid);
                     }
                     // collPSGrid is replaced after assignment, but the grid keeps the filled
                     // collection. Later handlers reach that collection only through ItemsSource.
                     if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
                     {
                         dtGVW_admin.ItemsSource = collPSGrid;
                         collPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
                         dtGVW_admin.VerticalContentAlignment = VerticalAlignment.Center;
                         dtGVW_admin.CanUserSortColumns = false;
                         dtGVW_admin.CanUserAddRows = false;
                         dtGVW_admin.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
                         dtGVW_admin.Visibility = Visibility.Visible;
                     }
                     else
                     {
                         dtGVW_Main.ItemsSource = collPSGrid;
                         collPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
                         dtGVW_Main.VerticalContentAlignment = VerticalAlignment.Center;
                         dtGVW_Main.CanUserSortColumns = false;
                         dtGVW_Main.CanUserAddRows = false;
                         dtGVW_Main.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
                         dtGVW_Main.Visibility = Visibility.Visible;
                     }
                     // When invalid sessions exist, their grid is shown and the session grid gets
                     // scroll bars once it has more than 6 rows. Otherwise the session grid is
                     // fixed at 300 high and its vertical bar appears from 10 rows on.
                     if (dtInvalidSessionDisplay.Rows.Count > 0)
                     {
                         dtGVW_Invalid.Items.Clear();
                         dtGVW_Invalid.ItemsSource = dtInvalidSessionDisplay.DefaultView;
                         dtGVW_Invalid.VerticalContentAlignment = VerticalAlignment.Center;
                         dtGVW_Invalid.CanUserSortColumns = false;
                         dtGVW_Invalid.CanUserAddRows = false;
                         dtGVW_Invalid.IsEnabled = true;
                         dtGVW_Invalid.Visibility = Visibility.Visible;
                         Border_dtGVW_Invalid.Visibility = Visibility.Visible;
                         if (dtProvisionalSessionDisplay.Rows.Count > 6)
                         {
                             dtGVW_Main.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
                             dtGVW_Main.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible;
                             dtGVW_admin.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
                             dtGVW_admin.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible;
                         }
                     }
                     else
                     {
                         dtGVW_Main.Height = 300;
                         dtGVW_Main.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden;
                         dtGVW_admin.Height = 300;
                         dtGVW_admin.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden;
                         dtGVW_Invalid.Visibility = Visibility.Hidden;
                         Border_dtGVW_Invalid.Visibility = Visibility.Hidden;
                         if (dtProvisionalSessionDisplay.Rows.Count < 10)
                         {
                             dtGVW_Main.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
                             dtGVW_admin.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
                         }
                         else
                         {
                             dtGVW_Main.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
                             dtGVW_admin.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
                         }
                     }
                     // With no kept sessions there is nothing to upload, so the upload button is
                     // hidden.
                     if (dtProvisionalSessionDisplay.Rows.Count == 0)
                     {
                         btnUpload.Visibility = Visibility.Hidden;
                     }
                 }), DispatcherPriority.Normal);
            }
            catch (Exception ex)
            {
                Common.LogActivity(ex.Message);
                MessageBox.Show(ex.Message);
            }
            backgroundWorker_Loading.ReportProgress(100);
        }
        /// <summary>
        /// Runs whether loading worked or failed, so the loader never stays over the window after
        /// the worker ends.
        /// </summary>
        private void backgroundWorker_Loading_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            Loader.Visibility = Visibility.Hidden;
        }


        /// <summary>
        /// The button's Tag holds the row's SN. A grid with a single row cannot lose it. Otherwise,
        /// after confirmation, a new collection of every row whose SN differs becomes ItemsSource.
        /// Surviving rows keep their SN and ascending order, so they still point at the right
        /// MergedSessionDisplayList entry.
        /// </summary>
        private void btnDeleteSession_Click(object sender, RoutedEventArgs e)
        {
            var btn = sender as Button;
            // The hidden grid has no items after loading, so only the shown grid can trigger this
            // check.
            if (dtGVW_Main.Items.Count == 1 || dtGVW_admin.Items.Count == 1)
            {
                var errInfoWindow = new ErrorInfoWindow();
                errInfoWindow.Owner = this;
                errInfoWindow.Header = "Delete Session";
                errInfoWindow.Message = "You cannot delete all of the uploaded sessions. At least 1 session is required to complete the Overnight Oximtery upload.";
                errInfoWindow.WindowType = 2;
                errInfoWindow.ShowDialog();
            }
            else
            {
                var errInfoWindow = new ErrorInfoWindow();
                errInfoWindow.Owner = this;
                errInfoWindow.Message = "Are you sure you want to delete Session " + btn.Tag.ToString() + "?";
                errInfoWindow.Header = "Delete Session";
                errInfoWindow.WindowType = 1;
                errInfoWindow.ShowDialog();
                if (errInfoWindow.WindowResult == 1)
                {
                    ObservableCollection<ProvsionalSessionGrid> newPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
                    ObservableCollection<ProvsionalSessionGrid> currentPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
                    if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
                    {
                        currentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_admin.ItemsSource;
                    }
                    else
                    {
                        currentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_Main.ItemsSource;
                    }
                    foreach (ProvsionalSessionGrid psGrid in currentPSGrid)
                    {
                        if (psGrid.SN != btn.Tag.ToString())
                        {
                            newPSGrid.Add(psGrid);
                        }
                    }
                    if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
                    {
                        dtGVW_admin.ItemsSource = newPSGrid;
                    }
                    else
                    {
                        dtGVW_Main.ItemsSource = newPSGrid;
                    }
                    newPSGrid = new ObservableCollection<ProvsionalSessionGrid>();

                }
            }
        }
        /// <summary>
        /// Saves the window state in LoginDetails for the next screen, opens the previous upload
        /// step owned by ParentWindow.ParentScreen, and closes. ExitApplication is cleared first so
        /// Window_Closing doesn't prompt.
        /// </summary>
        private void btnPrev_Click(object sender, RoutedEventArgs e)
        {
            ExitApplication = false;
            if (this.WindowState == System.Windows.WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            OximeterResultsUpload OximeterResultsUploadScreen = new OximeterResultsUpload();
            OximeterResultsUploadScreen.Owner = ParentWindow.ParentScreen;
            OximeterResultsUploadScreen.Show();
            this.Visibility = Visibility.Hidden;
            this.Close();
        }
        /// <summary>
        /// While ExitApplication is still true, confirming ends the whole process with
        /// Environment.Exit(0), and refusing cancels the close. On a navigation close the handler
        /// is removed from the static auto-logoff event so that event stops calling into this
        /// closed window.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (ExitApplication)
            {
                var errInfoWindow = new ErrorInfoWindow();
                errInfoWindow.Owner = this;
                errInfoWindow.Message = "Are you sure you want to close the application?";
                errInfoWindow.Header = "Close";
                errInfoWindow.WindowType = 1;
                errInfoWindow.ShowDialog();
                if (errInfoWindow.WindowResult == 1)
                    Environment.Exit(0);
                else
                    e.Cancel = true;

            }
            else
            {
                AutoLogOffHelper.ForceAutoLogOffEvent -= new AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }
        /// <summary>
        /// Hides the navigation buttons for the whole upload; they come back only after a
        /// validation error or a failed post. The check rejects any row set to overnight on oxygen
        /// that has no flow rate, before anything is built.
        /// </summary>
        private void btnUpload_Click(object sender, RoutedEventArgs e)
        {
            btnUpload.Visibility = Visibility.Hidden;
            btnPrev.Visibility = Visibility.Hidden;
            btnCancel.Visibility = Visibility.Hidden;
            //Session Validation
            ObservableCollection<ProvsionalSessionGrid> currentPSGrid;
            if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
            {
                currentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_admin.ItemsSource;
            }
            else
            {
                currentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_Main.ItemsSource;
            }
            foreach (ProvsionalSessionGrid psGrid in currentPSGrid)
            {
                if (psGrid.TestCondition == Convert.ToInt16(TestConditionType.OvernightonOxygen).ToString() && String.IsNullOrEmpty(psGrid.O2FlowRate))
                {
                    btnUpload.Visibility = Visibility.Visible;
                    btnPrev.Visibility = Visibility.Visible;
                    btnCancel.Visibility = Visibility.Visible;
                    var errInfoWindow = new ErrorInfoWindow();
                    errInfoWindow.Owner = this;
                    errInfoWindow.Header = "Error";
                    errInfoWindow.Message = "O2 Flow Rate must not be left blank when Test Condition is \"Overnight on Oxygen\".";
                    errInfoWindow.WindowType = 2;
                    errInfoWindow.ShowDialog();
                    return;
                }
            }
            //upload
            if (this.WindowState == System.Windows.WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            Loader.Visibility = Visibility.Visible;
            List<Session> sessionInfo = new List<Session>();
            List<string> sessionSummaryList = new List<string>();
            List<string> ResponseSessionSummaryList = new List<string>();
            List<string> currentTestConditionList = new List<string>();
            List<string> currentO2FlowRateList = new List<string>();
            dtGVW_Main.IsEnabled = false;
            dtGVW_admin.IsEnabled = false;
            // Each remaining row's SN finds its merged session-info line numbers, which are also
            // session numbers in the processed file. The row's condition and flow rate are
            // repeated once per merged part, so both lists hold one entry per included session.
            // Example: rows SN 1 ("1,2") and SN 3 ("5") give sessions 1, 2, 5 and conditions c1,
            // c1, c3.
            if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
            {
                for (int i = 0; i <= dtGVW_admin.Items.Count - 1; i++)
                {
                    List<string> sessionValue = MergedSessionDisplayList[Convert.ToInt32(currentPSGrid[i].SN) - 1].Split(',').ToList();
                    ResponseSessionSummaryList.AddRange(sessionValue);
                    for (int j = 0; j < sessionValue.Count; j++)
                    {
                        currentTestConditionList.Add(currentPSGrid[i].TestCondition);
                        currentO2FlowRateList.Add(currentPSGrid[i].O2FlowRate);
                    }
                }
            }
            else
            {
                for (int i = 0; i <= dtGVW_Main.Items.Count - 1; i++)
                {
                    List<string> sessionValue = MergedSessionDisplayList[Convert.ToInt32(currentPSGrid[i].SN) - 1].Split(',').ToList();
                    ResponseSessionSummaryList.AddRange(sessionValue);
                    for (int j = 0; j < sessionValue.Count; j++)
                    {
                        currentTestConditionList.Add(currentPSGrid[i].TestCondition);
                        currentO2FlowRateList.Add(currentPSGrid[i].O2FlowRate);
                    }
                }
            }
            currentPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
            int CurrSNForFinalProcessedList = 0;
            int CurrSNForPSGridList = 0;
            bool ttt = false;
            HardwareSerialNumber = "";
            // The hardware serial number is the text after the first '=' in the fourth comma field
            // of the header line, trimmed. A fourth field with no '=' makes Split('=')[1] throw.
            string[] info=  SessionInfoList[0].Split(',');
            if (info.Length >= 4)
            { 
                HardwareSerialNumber =info[3].Split('=')[1].Trim();
            }
            // Walks every reading in file order, numbering sessions by each "1" first token, and
            // keeps a reading only when its session number is listed. Readings before the first
            // "1" carry number 0 and are never kept. CurrSNForPSGridList counts the included
            // sessions seen so far; because grid rows stay in ascending order, it lines up with
            // the condition lists filled above.
            for (int i = 0; i <= FinalProcessedList.Count - 1; i++)
            {
                string ss = FinalProcessedList[i];
                if (ss.Split(' ')[0] == "1")
                {
                    CurrSNForFinalProcessedList = CurrSNForFinalProcessedList + 1;
                    ttt = true;
                }
                else
                {
                    ttt = false;
                }
                if (ResponseSessionSummaryList.Contains(CurrSNForFinalProcessedList.ToString()))
                {
                    if (ttt)
                    {
                        /*    Device=@getinfo-response h=ATM34 i f SCAN ESTHER DEVID=028181987133060921035634CMD=STOP_SCAN_RESPONSE_OK [DEVICE=ATM34,SCAN ESTHER,DEVID=028181987133060921035634,MAGIC=8C0C] */
                        string getinforesp = SessionInfoList[CurrSNForFinalProcessedList].Split(']')[0] + "]";
                        //Covidian
                        //@Getinfo:model=SPOTLIGHT 2020 h=2020-02 i=f name=SCAN1 devid=CDI0000000000228112018069993CMD=STOP_SCAN_RESPONSE_OK [DEVICE=2020-02,SCAN1,CDI0000000000228112018069993,MAGIC=8C0C] 
                        if (getinforesp.Contains("@"))
                        {
                            string[] getinforesp1 = getinforesp.Split('[');
                            string hComponent = "";
                            string devInfo = "";
                            if (PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien22)) || PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien18)))
                            {
                                hComponent = getinforesp1[0].Replace("@", "").Trim();
                                devInfo = getinforesp1[1].Replace("]", "");
                            }
                            else
                            {
                                hComponent = getinforesp1[0].Split('D')[0].Replace("@", "").Trim();
                            }
                            // Each frequency stays "-1" unless the device's bracketed part
                            // supplies it. A value runs from just after its "KEY=" to the next
                            // comma, and Covidien18's ATM value is stored in accfreq.
                            string accfreq = "-1";
                            string affreq = "-1";
                            string wffreq = "-1";
                            string spo2freq = "-1";
                            if (PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien22)))
                            {
                                //Get device info
                                //ACCFREQ=215,AFFREQ=82.05,WFFREQ=891,SPO2FREQ=915
                                if(devInfo.IndexOf("ACCFREQ")!=-1)
                                      accfreq = devInfo.Substring(devInfo.IndexOf("ACCFREQ=") + ("ACCFREQ=").Length).Split(',')[0];
                                if (devInfo.IndexOf("AFFREQ") != -1)
                                    affreq = devInfo.Substring(devInfo.IndexOf("AFFREQ=") + ("AFFREQ=").Length).Split(',')[0];
                                if (devInfo.IndexOf("WFFREQ") != -1)
                                    wffreq = devInfo.Substring(devInfo.IndexOf("WFFREQ=") + ("WFFREQ=").Length).Split(',')[0];
                                if (devInfo.IndexOf("SPO2FREQ") != -1)
                                    spo2freq = devInfo.Substring(devInfo.IndexOf("SPO2FREQ=") + ("SPO2FREQ=").Length).Split(',')[0];

                            }
                            else if (PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien18)))
                            {
                                //Get device info
                                //ATM=791
                                if (devInfo.IndexOf("ATM") != -1)
                                    accfreq = devInfo.Substring(devInfo.IndexOf("ATM=") + ("ATM=").Length).Split(',')[0];
                            }

                            // The summary line joins the head, four frequencies, and this
                            // session's condition and flow rate with commas. Indexing with
                            // CurrSNForPSGridList before it is incremented picks the current
                            // session's entry.
                            sessionSummaryList.Add(hComponent + "," + accfreq + "," + affreq + "," + wffreq + "," + spo2freq+"," + currentTestConditionList[CurrSNForPSGridList] + "," + currentO2FlowRateList[CurrSNForPSGridList]);
                        }
                        // Incremented on every first reading of an included session, with or
                        // without '@', so sessions are renumbered 1..k in upload order. With
                        // sessions 1, 2 and 5 kept, their readings carry SessionID 1, 2 and 3.
                        CurrSNForPSGridList = CurrSNForPSGridList + 1;
                    }
                    Session session = new Session();
                    session.SessionID = CurrSNForPSGridList.ToString();
                    // Token 0 is the in-session sequence, followed by SpO2 and heart beat. The
                    // rest depends on the device: Covidien22 sends RR and SS in tokens 3–4;
                    // Covidien18 has temperature, ETCO2 and RR in tokens 3–5 plus ETCO2Percent in
                    // token 6; other devices stop at token 5. A line with fewer tokens throws
                    // IndexOutOfRangeException.
                    session.DetailSequence = ss.Split(' ')[0];
                    session.SPO2 = ss.Split(' ')[1];
                    session.HeartBeat = ss.Split(' ')[2];
                    if (PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien22)))
                    {
                        session.RR = ss.Split(' ')[3];
                        session.SS = ss.Split(' ')[4];
                    }                  
                    else if(PatientDetails.DeviceID == Convert.ToString(Convert.ToInt16(DeviceType.Covidien18)))
                    {

                        //@1 97 88 26.10 34.32 6 0.00
                        session.Temperature = ss.Split(' ')[3];
                        session.ETCO2 = ss.Split(' ')[4];
                        session.RR = ss.Split(' ')[5];
                        session.ETCO2Percent = ss.Split(' ')[6];
                    }
                    else
                    {
                        session.Temperature = ss.Split(' ')[3];
                        session.ETCO2 = ss.Split(' ')[4];
                        session.RR = ss.Split(' ')[5];
                    }
                    sessionInfo.Add(session);
                }
            }
            this.Cursor = Cursors.Wait;
            // Bundles every kept reading and one summary line per included session with the
            // reading, customer, device and patient identifiers.
            SessionDetail sessionDetail = new SessionDetail();
            sessionDetail.Details = sessionInfo;
            sessionDetail.Info = sessionSummaryList;
            sessionDetail.ReadingID = ReadingID;
            sessionDetail.CustomerID = Class.LoginDetails.CurrentCustomerID;
            sessionDetail.DeviceSerialNumber = MireRa.Class.PatientDetails.DeviceSerialNumber;
            sessionDetail.Initials = MireRa.Class.PatientDetails.Initials;
            sessionDetail.DeviceID = MireRa.Class.PatientDetails.DeviceID;
            sessionDetail.HardwareSerialNumber = HardwareSerialNumber;
            sessionDetail.ApplicationVersion= MireRa.Class.LoginDetails.APPVersion.ToString();
            var ser = new JavaScriptSerializer();
            // JavaScriptSerializer rejects output longer than its MaxJsonLength, and the payload
            // carries one entry per kept reading, so the limit is raised close to int.MaxValue.
            ser.MaxJsonLength = int.MaxValue - 3;
            PostDataGlobal = new StringBuilder();
            PostDataGlobal.Append(ser.Serialize(sessionDetail));
            // Posting on a worker keeps the window responsive. The loader, wait cursor and
            // disabled grids stay until backgroundWorker1_RunWorkerCompleted.
            backgroundWorker_DataPost.RunWorkerAsync();
        }
        /// <summary>
        /// Posts PostDataGlobal as JSON to SaveSession with the auth header from Common and a
        /// 200-second timeout. The upload counts as done only when the body reads "SUCCESS",
        /// ignoring case; any other body is shown as an error. A thrown exception, including a
        /// non-success HTTP status raised by GetResponse, is logged and leaves bUploadSuccess
        /// unchanged.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // Sets the allowed TLS versions for the whole process, not just this request,
                // before the connection is opened.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                HttpWebRequest request = WebRequest.Create(MireRa.Class.LoginDetails.APIBaseURL + "/api/app/SaveSession") as HttpWebRequest;
                request.ContentType = "application/json";
                request.Timeout = 200000;
                request.Method = "POST";
                AuthenticationHeaderValue AuthHeader = Common.GetAuthHeader();
                request.Headers.Add("Authorization", AuthHeader.ToString());
                using (var streamWriter = new System.IO.StreamWriter(request.GetRequestStream()))
                {
                    streamWriter.Write(PostDataGlobal);
                    streamWriter.Close();
                }
                string responseValue = string.Empty;
                using (var response = request.GetResponse() as HttpWebResponse)
                {
                    using (var streamReader = new System.IO.StreamReader(response.GetResponseStream()))
                    {
                        responseValue = streamReader.ReadToEnd();
                        streamReader.Close();
                    }
                    if (responseValue.ToUpper() == "SUCCESS")
                    {
                        bUploadSuccess = true;
                    }
                    else
                    {
                        bUploadSuccess = false;
                        MessageBox.Show(responseValue, "Error");
                    }
                    response.Close();
                }
                backgroundWorker_DataPost.ReportProgress(100);
            }
            catch (Exception ex)
            {
                Common.LogActivity(ex.Message);
                MessageBox.Show(ex.Message);
            }
        }
        /// <summary>
        /// On success it sets the global upload flag and hands ReadingID to a new SessionSummary
        /// window. Otherwise it restores every control the upload click hid or disabled so the user
        /// can retry, and the next click rebuilds the payload from the grid.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (bUploadSuccess)
            {
                ExitApplication = false;
                Class.UploadStatus.UploadSucess = true;
                this.Visibility = Visibility.Hidden;
                SessionSummary sessionSummaryScreen = new SessionSummary();
                sessionSummaryScreen.ReadingID = ReadingID;
                sessionSummaryScreen.Owner = ParentWindow.ParentScreen;
                sessionSummaryScreen.Show();
                this.Close();
            }
            else
            {
                btnUpload.Visibility = Visibility.Visible;
                btnPrev.Visibility = Visibility.Visible;
                btnCancel.Visibility = Visibility.Visible;
                dtGVW_Main.IsEnabled = true;
                dtGVW_admin.IsEnabled = true;
                this.Cursor = Cursors.Arrow;
                Loader.Visibility = Visibility.Hidden;
            }
        }
        /// <summary>
        /// Returns to the patient list straight away, without the confirmation the cancel button
        /// asks for, and drops any grid edits.
        /// </summary>
        private void btnPatinetList_Click(object sender, RoutedEventArgs e)
        {
            ExitApplication = false;
            PatientSelection patienListingScr = new PatientSelection();
            patienListingScr.Owner = ParentWindow.ParentScreen;
            patienListingScr.Show();
            if (this.WindowState == System.Windows.WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            this.Visibility = Visibility.Hidden;
            this.Close();
        }
        /// <summary>
        /// After confirmation, saves the window state and shows Login owned by
        /// ParentWindow.ParentScreen before closing.
        /// </summary>
        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            var errInfoWindow = new ErrorInfoWindow();
            errInfoWindow.Owner = this;
            errInfoWindow.Message = "Are you sure you want to Logout?";
            errInfoWindow.Header = "Logout";
            errInfoWindow.WindowType = 1;
            errInfoWindow.ShowDialog();
            if (errInfoWindow.WindowResult == 1)
            {
                ExitApplication = false;
                if (this.WindowState == System.Windows.WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                Login loginScr = new Login();
                loginScr.Owner = ParentWindow.ParentScreen;
                loginScr.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }

        }
        /// <summary>
        /// Same navigation as the patient-list button, but it asks first and names the patient.
        /// Anything edited in the grid is discarded.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            var errInfoWindow = new ErrorInfoWindow();
            errInfoWindow.Owner = this;
            errInfoWindow.Message = "Are you sure you want to cancel out of the Overnight Oximetry upload wizard for " + PatientDetails.Patient_Name + " and return back to the patient list?";
            errInfoWindow.Header = "CANCEL";
            errInfoWindow.WindowType = 1;
            errInfoWindow.ShowDialog();
            if (errInfoWindow.WindowResult == 1)
            {
                ExitApplication = false;
                if (this.WindowState == System.Windows.WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                PatientSelection patientSelection = new PatientSelection();
                patientSelection.Owner = ParentWindow.ParentScreen;
                patientSelection.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }
        /// <summary>
        /// The combo's Tag carries the row's SN, and a null SelectedValue leaves the row unchanged.
        /// Choosing room air hides and clears the flow rate so an old rate is not uploaded.
        /// Clearing and resetting ItemsSource makes the grid rebuild its rows so the changed
        /// visibility appears.
        /// </summary>
        private void TestConditionComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            ObservableCollection<ProvsionalSessionGrid> CurrentPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
            if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
            {
                CurrentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_admin.ItemsSource;
            }
            else
            {
                CurrentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_Main.ItemsSource;
            }
            foreach (ProvsionalSessionGrid psGrid in CurrentPSGrid)
            {
                if (psGrid.SN == cb.Tag.ToString())
                {
                    if (cb.SelectedValue != null)
                    {
                        psGrid.TestCondition = cb.SelectedValue.ToString();
                        if (psGrid.TestCondition == Convert.ToInt16(TestConditionType.OvernightonRoomAir).ToString())
                        {
                            psGrid.O2FlowRateVisibility = Visibility.Hidden;
                            psGrid.O2FlowRate = "";
                        }
                        else
                        {
                            psGrid.O2FlowRateVisibility = Visibility.Visible;
                        }
                        if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
                        {
                            dtGVW_admin.ItemsSource = null;
                            dtGVW_admin.ItemsSource = CurrentPSGrid;
                        }
                        else
                        {
                            dtGVW_Main.ItemsSource = null;
                            dtGVW_Main.ItemsSource = CurrentPSGrid;
                        }
                        break;
                    }
                }
            }
        }
        /// <summary>
        /// Stores the chosen flow-rate value in the matching row. btnUpload_Click reads it from
        /// there, and an empty value with overnight on oxygen blocks the upload.
        /// </summary>
        private void O2FlowRate_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            ObservableCollection<ProvsionalSessionGrid> CurrentPSGrid = new ObservableCollection<ProvsionalSessionGrid>();
            if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
            {
                CurrentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_admin.ItemsSource;
            }
            else
            {
                CurrentPSGrid = (ObservableCollection<ProvsionalSessionGrid>)dtGVW_Main.ItemsSource;
            }
            foreach (ProvsionalSessionGrid psGrid in CurrentPSGrid)
            {
                if (psGrid.SN == cb.Tag.ToString())
                {
                    if (cb.SelectedValue != null)
                    {
                        psGrid.O2FlowRate = Convert.ToString(cb.SelectedValue);
                        if (MireRa.Class.LoginDetails.CurrentRoleID == Convert.ToInt32(RoleType.OxymapTechnician))
                        {
                            dtGVW_admin.ItemsSource = CurrentPSGrid;
                        }
                        else
                        {
                            dtGVW_Main.ItemsSource = CurrentPSGrid;
                        }
                        break;
                    }
                }
            }
        }

        #region Auto logoff implementation
        /// <summary>
        /// Initializes the auto logoff feature
        /// </summary>           
        private void InitializeAutoLogoffFeature()
        {
            // Passes this window's messages to Common.CallBackMethod and takes the timeout from
            // LoginDetails.SessionTime. The handler subscribed here is removed in Window_Closing
            // when the window closes through navigation.
            System.Windows.Interop.HwndSource source =
     System.Windows.Interop.HwndSource.FromHwnd(
     new System.Windows.Interop.WindowInteropHelper(this).Handle);
            source.AddHook(new System.Windows.Interop.HwndSourceHook(Common.CallBackMethod));
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            AutoLogOffHelper.ForceAutoLogOffEvent += AutoLogOffEvent;
            AutoLogOffHelper.StartAutoLogoffOption();
        }
        /// <summary>
        /// Shows the warning modally, owned by this window unless the main window's string form
        /// names LogOffWarning. A result of 0 saves the window state, opens Login and closes
        /// without asking. Any other result leaves this window as it is.
        /// </summary>
        private void AutoLogOffEvent()
        {
            var logOffWarning = new LogOffWarning();
            if (Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                logOffWarning.Owner = this;
            
            logOffWarning.ShowDialog();
                if (logOffWarning.WindowResult == 0)
                 {
                     ExitApplication = false;
                     if (this.WindowState == System.Windows.WindowState.Maximized)
                         LoginDetails.MaximizeWindow = 1;
                     else
                     {
                         LoginDetails.MaximizeWindow = 0;
                         LoginDetails.WindowHeight = this.ActualHeight;
                         LoginDetails.WindowWidth = this.ActualWidth;
                     }
                Login loginScr = new Login();
                    loginScr.Show();
                    this.Visibility = Visibility.Hidden;
                    this.Close();
                 }
            
        }
        #endregion
    }
}
