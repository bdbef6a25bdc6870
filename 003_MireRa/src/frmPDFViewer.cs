/*
 * Downloads one report PDF from the web API on a background thread, then shows it in an embedded
 * Acrobat viewer. The caller sets Report, ReadingID, SessionID and, for hourly reports, ProfoxHour
 * before the form loads. Load starts the worker, DoWork writes the response to a fixed temp file,
 * and RunWorkerCompleted opens that file in the viewer.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Net.Http;
using System.Windows.Forms;
using System.Net.Http.Headers;
using MireRa.Class;
using MireRa;

namespace MireRa
{
    public partial class frmPDFViewer : Form
    {
        /// <summary>
        /// Load starts this worker, not the designer's backgroundWorker1, and attaches both
        /// handlers to it.
        /// </summary>
        private readonly BackgroundWorker backgroundWorker2 = new BackgroundWorker();

        public string ReadingID;
        public string SessionID;
        public string Report;
        public int ProfoxHour;
        private string BasePath;
        private string strReporFile = "ReportPDF.pdf";

        public frmPDFViewer()
        {
            InitializeComponent();

            BasePath = Common.GetApplicationTempPath();
            // Replaces the bare default name with a full path in the temp folder. Every later
            // write, load and delete uses this path.
            strReporFile = BasePath + "\\ReportPDF.pdf" ;

            // Removes a file left by an earlier viewer, so the viewer cannot open an old report.
            if (File.Exists(strReporFile)) File.Delete(strReporFile);
        }

        private void frmPDFViewer_Load(object sender, EventArgs e)
        {
            axAcroPDF2.Visible = false;
            axAcroPDF2.SendToBack();

            // Report picks both the waiting text and the request. Any value other than the three
            // named ones, null included, falls through to the summary report.
            if (Report == "Detail")
            {
                lblProgressBar.Text = "Generating Oximetry Detail Report";
            }
            else if (Report == "ProfoxPOXDetail")
            {
                lblProgressBar.Text = "Generating Profox Detail Report";
            }
            else if (Report == "ProfoxPOXHourly")
            {
                lblProgressBar.Text = "Generating Profox " + ProfoxHour + " Hourly Report";
            }
            else
            {
                lblProgressBar.Text = "Generating Oximetry Summary Report";
            }
            
            backgroundWorker2.DoWork +=new DoWorkEventHandler(backgroundWorker1_DoWork);
            backgroundWorker2.RunWorkerCompleted += new RunWorkerCompletedEventHandler(backgroundWorker1_RunWorkerCompleted);

            backgroundWorker2.WorkerSupportsCancellation = true;
            backgroundWorker2.WorkerReportsProgress = true;

            backgroundWorker2.RunWorkerAsync();
        }

        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            // This runs on a thread-pool thread, so the blocking .Result calls do not freeze the
            // form. Any exception thrown here reaches RunWorkerCompleted as e.Error.
            var client = new HttpClient();
            HttpResponseMessage response = new HttpResponseMessage();
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();

            if (Report == "Detail")
            {
                response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SessionID + "&reportReference=" + "POXDetail").Result;
            }
            else if (Report == "ProfoxPOXDetail")
            {
                response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SessionID + "&reportReference=ProfoxPOXDetail").Result;
            }
            else if (Report == "ProfoxPOXHourly")
            {
                response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SessionID + "&reportReference=ProfoxPOXHourly&ProfoxHour=" + ProfoxHour).Result;
            }
            else
            {
                // A DeviceID equal to the string "21" requests POXSummaryVPODDream. Any other
                // value requests POXSummary.
                if (PatientDetails.DeviceID == 21.ToString())
                {
                    response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SessionID + "&reportReference=" + "POXSummaryVPODDream").Result;
                }
                else
                {
                    response = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/Reports?readingID=" + ReadingID + "&sessionID=" + SessionID + "&reportReference=" + "POXSummary").Result;
                }
            }

            // A non-success status throws here, before any file is written.
            response.EnsureSuccessStatusCode();
            File.WriteAllBytes(strReporFile, response.Content.ReadAsByteArrayAsync().Result);
            Cursor.Current = Cursors.WaitCursor;
            backgroundWorker2.ReportProgress(100);
        }

        /// <summary>
        /// Raised back on the UI thread, so the ActiveX viewer and labels can be touched here. If
        /// the form was closed meanwhile, the report written after its close is removed; a failed
        /// download is shown and the form closes.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            Cursor.Current = Cursors.Default;
            if (IsDisposed || !Visible)
            {
                if (File.Exists(strReporFile)) File.Delete(strReporFile);
                return;
            }
            if (e.Error != null)
            {
                MessageBox.Show(e.Error.GetBaseException().Message, "Error");
                Close();
                return;
            }
            // The viewer stays hidden behind the waiting picture until the file exists. FitH fits
            // the page width to the control.
            axAcroPDF2.Visible = true;
            axAcroPDF2.LoadFile(strReporFile);
            axAcroPDF2.setView("FitH");
            PictureBoxWaiting.Visible = false;
            lblProgressBar.Visible = false;
        }

        private void frmPDFViewer_FormClosed(object sender, FormClosedEventArgs e)
        {
            // This runs on every close, including the error path above. If the download finishes
            // after the close, RunWorkerCompleted deletes the file instead.
            if (File.Exists(strReporFile)) File.Delete(strReporFile);
        }
    }
}
