/*
 * Loads a session data report for the SessionID and ReadingID set by the caller, shows it, and
 * exports it to CSV. Window_Loaded starts a BackgroundWorker whose DoWork fetches the report over
 * HTTP and splits the returned DataSet into three table fields. RunWorkerCompleted then fills the
 * header labels from the order and session tables, and binds the data table to the grid, hiding
 * and sizing columns by device. btnExcel_Click reads the same data table field, so the export
 * button stays hidden until loading succeeds. Window_SourceInitialized strips the minimize and
 * maximize boxes from the native window style.
 */
using FontAwesome.WPF;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using MireRa.Class;
using MessageBox = System.Windows.MessageBox;
namespace MireRa
{
    /// <summary>
    /// Interaction logic for SessionData.xaml
    /// </summary>
    public partial class SessionData : Window
    {
        /// <summary>
        /// Per-row readings from the first result table; filled on the worker thread, bound to the
        /// grid, and copied for CSV export.
        /// </summary>
        private DataTable dtSessionData = new DataTable();
        /// <summary>
        /// Patient, physician and device details; only its first row is read.
        /// </summary>
        private DataTable dtOrderDetails = new DataTable();
        /// <summary>
        /// Session start and test condition details; only its first row is read.
        /// </summary>
        private DataTable dtSessionDetails = new DataTable();
        string strSource = "";
        /// <summary>
        /// Set by the caller before the window loads and parsed with Convert.ToDateTime under the
        /// current culture, so it must be in a form that culture accepts; a null value shows as
        /// DateTime.MinValue.
        /// </summary>
        public string strSessionEndTime;
        /// <summary>
        /// Both IDs are placed unencoded into the report query string; SessionID also names the
        /// export file, and ReadingID titles the save prompt.
        /// </summary>
        public string SessionID;
        public string ReadingID;

        /// <summary>
        /// Folder returned by Common.GetApplicationTempPath, filled in the constructor.
        /// </summary>
        private string BasePath = "";
        [DllImport("user32.dll")]
        static extern Int32 GetWindowLong(IntPtr hWnd, Int32 nIndex);

        /// <summary>
        /// Index -16 makes GetWindowLong and SetWindowLong read and write the window style.
        /// </summary>
        const Int32 GWL_STYLE = -16;
        const int WS_MAXIMIZEBOX = 0x10000;
        const int WS_MINIMIZEBOX = 0x20000;
        /// <summary>
        /// The two box bits combined: 0x10000 | 0x20000 = 0x30000.
        /// </summary>
        const int WS_BOTH = 0x30000;

        [DllImport("user32.dll")]
        static extern Int32 SetWindowLong(IntPtr hWnd, Int32 nIndex, Int32 dwNewLong);

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
            IntPtr hwnd = new WindowInteropHelper((Window)sender).Handle;
            Int32 value = GetWindowLong(hwnd, GWL_STYLE);
            // Masking with ~0x30000 clears only the maximize and minimize bits and keeps every
            // other style bit; the native handle already exists at SourceInitialized, before the
            // window is first shown.
            SetWindowLong(hwnd, GWL_STYLE, (Int32)(value & ~WS_BOTH));
        }
        public SessionData()
        {
            this.InitializeComponent();
            ShowInTaskbar = false;
            //Set Current MainWindow.  
            Application.Current.MainWindow = this;
            BasePath = Common.GetApplicationTempPath();

        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            btnExcel.Visibility = Visibility.Hidden;
            IconCSV.Visibility = Visibility.Hidden;
            // Results stay hidden and the loader shows until the completion handler decides what
            // to reveal.
            Loader.Visibility = Visibility.Visible;
            dgv_POXSessionData.Visibility = Visibility.Hidden;
            PatientDetailsGrid.Visibility = Visibility.Hidden;
            // Handlers are attached before RunWorkerAsync, so both are in place when the work
            // starts.
            backgroundWorker1.DoWork += backgroundWorker1_DoWork;
            backgroundWorker1.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;
            backgroundWorker1.RunWorkerAsync();
        }
        readonly BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {


            // DoWork runs on a thread-pool thread, so blocking on .Result does not freeze the UI.
            // BackgroundWorker catches any exception from the request, status check or parsing and
            // hands it to RunWorkerCompleted as e.Error.
            var client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();

            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();
            // Example: SessionID "12" and ReadingID "3" request
            // .../api/app/POXSessionDataReport?sessionID=12&readingID=3.
            response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/" + "POXSessionDataReport?sessionID=" + SessionID + "&readingID=" + ReadingID).Result;
            // A non-success status throws HttpRequestException here.
            response.EnsureSuccessStatusCode();

            var content = response.Content.ReadAsStringAsync().Result;
            var ReportData = JsonConvert.DeserializeObject<DataSet>(content);

            // Tables are taken by position, so the response must hold at least three tables, in
            // the order data, order details, session details. Fewer tables raise
            // IndexOutOfRangeException, which surfaces as e.Error.
            dtSessionData = ReportData.Tables[0];
            dtOrderDetails = ReportData.Tables[1];
            dtSessionDetails = ReportData.Tables[2];

            // Drops SpO2Artifact before binding or export, so neither the grid nor the CSV shows
            // it; a response without that column is accepted.
            if (dtSessionData.Columns.Contains("SpO2Artifact"))
            {
                dtSessionData.Columns.Remove("SpO2Artifact");
            }

            backgroundWorker1.ReportProgress(100);

        }
        /// <summary>
        /// Runs on the UI thread after DoWork finishes. A failed request or parse is shown and the
        /// grid stays hidden; otherwise it expects at least one row in both the order and session
        /// tables.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                ErrorInfoWindow objError = new ErrorInfoWindow();
                objError.Owner = this;
                objError.Header = "Error";
                // GetBaseException unwraps the AggregateException thrown by .Result, so the
                // innermost cause is shown.
                objError.Message = "Something Went Wrong." + Environment.NewLine + e.Error.GetBaseException().Message;
                objError.WindowType = 0;
                objError.ShowDialog();
                // Only the loader is hidden; the grid, details and export controls stay hidden.
                Loader.Visibility = Visibility.Hidden;
                return;
            }
            DataRow drOrderDetails = dtOrderDetails.Rows[0];
            PatientName.Content = Convert.ToString(drOrderDetails["PatientFirstName"]) + " " + Convert.ToString(drOrderDetails["PatientLastName"]);
            PhysicianName.Content = Convert.ToString(drOrderDetails["PhysicianFirstName"]) + " " + Convert.ToString(drOrderDetails["PhysicianLastName"]);
            DeviceSerialNumber.Content = Convert.ToString(drOrderDetails["DeviceSerialNumber"]);
            Device.Content = Convert.ToString(drOrderDetails["DeviceDesc"]);
            // Taken from the order row and used only for the atmospheric pressure below; the grid
            // layout uses PatientDetails.DeviceID instead.
            int deviceID = Convert.ToInt32(drOrderDetails["DeviceID"]);
            DataRow drSessionDetails = dtSessionDetails.Rows[0];
            // Escaped slashes keep a literal "/" whatever the culture's date separator, and HH
            // gives 24-hour time.
            SessionStartTime.Content = Convert.ToDateTime(drSessionDetails["SessionStartTime"]).ToString(@"MM\/dd\/yyyy HH:mm:ss");
            // The end time comes from the caller's field, not from the session table.
            SessionEndTime.Content = Convert.ToDateTime(strSessionEndTime).ToString(@"MM\/dd\/yyyy HH:mm:ss");
            if (drSessionDetails["O2FlowRate"] != DBNull.Value)
            {
                // Example: TestConditionDesc "A" and O2FlowRateDesc "B" give "A at B"; when
                // O2FlowRate is 421, OtherFio2LPM replaces O2FlowRateDesc.
                TestCondition.Content = Convert.ToString(drSessionDetails["TestConditionDesc"]) + " at " + (Convert.ToInt32(drSessionDetails["O2FlowRate"]) == 421 ? Convert.ToString(drSessionDetails["OtherFio2LPM"]) : Convert.ToString(drSessionDetails["O2FlowRateDesc"]));
            }
            else
            {
                TestCondition.Content = Convert.ToString(drSessionDetails["TestConditionDesc"]);
            }
            ATMPressure.Content = Convert.ToString(drSessionDetails["AtmosphericPressure"]);
            // Pressure and its label stay visible only when the order row's DeviceID is 17; the
            // value is assigned either way.
            if (deviceID != 17)
            {
                ATMPressure.Visibility = Visibility.Hidden;
                ATMPressureLabel.Visibility = Visibility.Hidden;
            }
            PatientDetailsGrid.Visibility = Visibility.Visible;
            dgv_POXSessionData.Visibility = Visibility.Visible;
            dgv_POXSessionData.ItemsSource = dtSessionData.DefaultView;
            // PatientDetails.DeviceID is compared as a string, so "21" or "17" must match exactly.
            // Columns are hidden by position: "21" hides 3, "17" hides 5, and any other value
            // hides 3, 4 and 5. btnExcel_Click drops named columns under the same three cases.
            if (PatientDetails.DeviceID == 21.ToString())
            {
                dgv_POXSessionData.Columns[3].Visibility = Visibility.Collapsed;
            }
            else if (PatientDetails.DeviceID == 17.ToString())
            {
                dgv_POXSessionData.Columns[5].Visibility = Visibility.Collapsed;
            }
            else
            {
                dgv_POXSessionData.Columns[3].Visibility = Visibility.Collapsed;
                dgv_POXSessionData.Columns[4].Visibility = Visibility.Collapsed;
                dgv_POXSessionData.Columns[5].Visibility = Visibility.Collapsed;
            }

            // Each branch sizes columns the matching branch above left visible; column 4 keeps its
            // default width for "17" and "21".
            if (PatientDetails.DeviceID != 17.ToString() && PatientDetails.DeviceID != 21.ToString())
            {
                dgv_POXSessionData.Columns[0].Width = 250;
                dgv_POXSessionData.Columns[1].Width = 155;
                dgv_POXSessionData.Columns[2].Width = 155;
            }
            else if (PatientDetails.DeviceID == 17.ToString())
            {
                dgv_POXSessionData.Columns[0].Width = 180;
                dgv_POXSessionData.Columns[1].Width = 100;
                dgv_POXSessionData.Columns[2].Width = 100;
                dgv_POXSessionData.Columns[3].Width = 100;
            }
            else if (PatientDetails.DeviceID == 21.ToString())
            {
                dgv_POXSessionData.Columns[0].Width = 180;
                dgv_POXSessionData.Columns[1].Width = 100;
                dgv_POXSessionData.Columns[2].Width = 100;
                dgv_POXSessionData.Columns[5].Width = 100;
            }
            // The export controls appear only after a successful load, so btnExcel_Click finds
            // dtSessionData filled.
            Loader.Visibility = Visibility.Hidden;
            btnExcel.Visibility = Visibility.Visible;
            IconCSV.Visibility = Visibility.Visible;
        }

        private void btnExcel_Click(object sender, RoutedEventArgs e)
        {
            string filePath = BasePath + @"\SessionData_" + SessionID + "_" + DateTime.Now.ToString("HHmmss") + ".csv";
            if (File.Exists(filePath)) File.Delete(filePath);
            StringBuilder csvContent = new StringBuilder();
            // Works on a copy, so removing columns does not change the table bound to the grid.
            DataTable dtTemp = dtSessionData.Copy();
            // Columns.Remove throws ArgumentException for a missing name, so the table must carry
            // every column removed in the chosen case.
            if (PatientDetails.DeviceID == 21.ToString())
            {
                dtTemp.Columns.Remove("ETCO2");
            }
            else if (PatientDetails.DeviceID == 17.ToString())
            {
                dtTemp.Columns.Remove("SS");
            }
            else
            {
                dtTemp.Columns.Remove("ETCO2");
                dtTemp.Columns.Remove("SS");
                dtTemp.Columns.Remove("RR");
            }
            IEnumerable<string> columnNames = dtTemp.Columns.Cast<DataColumn>().Select(column => column.ColumnName);
            // The header line lists the remaining column names in table order.
            csvContent.AppendLine(string.Join(",", columnNames));


            foreach (DataRow row in dtTemp.Rows)
            {
                // Each field becomes its ToString text, joined by commas without quoting.
                List<string> dataRow = row.ItemArray.Select(field => field.ToString()).ToList();
                // The first column must parse as a date; it is rewritten with a leading space and
                // culture-independent slashes.
                dataRow[0] = Convert.ToDateTime(dataRow[0]).ToString(@" MM\/dd\/yyyy HH:mm:ss");
                csvContent.AppendLine(string.Join(",", dataRow));
            }
            this.Cursor = System.Windows.Input.Cursors.Arrow;
            // WinForms save dialog with a suggested name; the file is written only when the user
            // confirms with OK.
            System.Windows.Forms.SaveFileDialog saveFile = new System.Windows.Forms.SaveFileDialog();
            saveFile.FileName = "POXSessionData_" + SessionID + "_" + DateTime.Now.ToString("HHmmss") + ".csv";
            saveFile.Filter = "Files(*.csv)|*.csv";
            saveFile.AddExtension = true;
            saveFile.DefaultExt = ".csv";
            if (saveFile.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                try
                {
                    try
                    {
                        // The inner catch handles only a failed write: it shows the error and
                        // returns without the open prompt.
                        File.WriteAllText(saveFile.FileName, csvContent.ToString());

                    }
                    catch (Exception ex)
                    {
                        ErrorInfoWindow objError1 = new ErrorInfoWindow();
                        objError1.Owner = this;
                        objError1.Header = "Error";
                        objError1.Message = "Something Went Wrong. Unable to Save file." + Environment.NewLine + ex.Message;
                        objError1.WindowType = 0;
                        objError1.ShowDialog();
                        return;
                    }




                    // After a successful write the user is asked whether to open the file; a
                    // WindowResult of 1 passes the path to Process.Start.
                    ErrorInfoWindow objError = new ErrorInfoWindow();
                    objError.Owner = this;
                    objError.Message = "Session Data is saved at " + saveFile.FileName + Environment.NewLine + "Do you want to open it?";
                    objError.Header = "Session Data : Reading ID - " + ReadingID;
                    objError.WindowType = 1;
                    objError.ShowDialog();

                    if (objError.WindowResult == 1)
                    {
                        System.Diagnostics.Process.Start(saveFile.FileName);
                    }
                }
                catch
                {
                    // Reached only after the file was written, from the prompt or Process.Start
                    // failing, so the message still gives the saved path.
                    ErrorInfoWindow objError = new ErrorInfoWindow();
                    objError.Owner = this;
                    objError.Header = "Error";
                    objError.Message = "Something Went Wrong." + Environment.NewLine + "Summary Report is saved at " + saveFile.FileName;
                    objError.WindowType = 0;
                    objError.ShowDialog();
                }

            }
        }
    }
}
