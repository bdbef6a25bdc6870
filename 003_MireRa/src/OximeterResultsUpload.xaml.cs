/*
 * Runs the oximeter results upload step by starting the helper POXUploadProcessing.exe and then
 * tracking its progress. The helper gets the device ID, plus the chosen COM port for every device
 * except "21". A BackgroundWorker polls status text files in the application temp folder and
 * pushes their values onto the progress bars and labels through the dispatcher. Completed.txt
 * means success and opens ProvisionalSessionSummary. Error.txt, or the helper exiting without
 * Completed.txt, brings back the first step and shows the error text. The ExitApplication flag
 * decides what closing does: ask to quit the whole process, or just leave this screen after
 * detaching the auto-logoff handler.
 */
using System;
using System.Linq;
using System.Diagnostics;
using System.IO;
using System.Xml;
using System.Windows.Interop;
using Newtonsoft.Json;
using System.Windows;
using Newtonsoft.Json.Linq;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for OximeterResultsUpload.xaml
    /// </summary>
    public partial class OximeterResultsUpload : Window
    {
        /// <summary>
        /// Stays true until a navigation path (success, Prev, Logout, Cancel, auto-logoff) clears
        /// it just before calling Close. Window_Closing reads it to choose between asking to quit
        /// the process and only unsubscribing from auto-logoff.
        /// </summary>
        private bool ExitApplication = true;
        /// <summary>
        /// Handle to the helper process. btnNext_Click replaces it on each start, and DoWork polls
        /// its HasExited to detect a helper that ended without writing Completed.txt.
        /// </summary>
        public Process sProcess = new Process();
        /// <summary>
        /// Written by DoWork on the worker thread and read by RunWorkerCompleted once the worker
        /// has finished, so the two never race.
        /// </summary>
        public bool bErrorInUpload = false;
        /// <summary>
        /// Set when Next starts a run and cleared by the completion handler. That handler does
        /// nothing while it is false, so each completed run is acted on only once.
        /// </summary>
        public bool bUploadStarted = false;
        /// <summary>
        /// Folder that holds every status file the helper writes. Each path in this window is built
        /// as BasePath plus a backslash and a file name.
        /// </summary>
        private string BasePath = "";

        /// <summary>
        /// A single worker reused for every attempt. btnNext_Click removes its handlers before
        /// adding them, so retries after a failure do not stack duplicate handlers.
        /// </summary>
        private readonly System.ComponentModel.BackgroundWorker BackgroundWorker1 = new System.ComponentModel.BackgroundWorker();

        public OximeterResultsUpload()
        {
            InitializeComponent();

            ShowInTaskbar = true;
            // Makes this window Application.Current.MainWindow. AutoLogOffEvent later compares
            // that property's ToString() value with "MireRa.LogOffWarning".
            System.Windows.Application.Current.MainWindow = this;

            CustomerName.Content = Class.LoginDetails.CustomerName;
            CompanyName.Content = Class.LoginDetails.CompanyName;

            BasePath = Class.Common.GetApplicationTempPath();

            // Logged-in roles 2, 4 and 8 get no edition label. For any other role, the patient's
            // RoleID picks the text: 16 gives "Office Plus Edition" and every other value gives
            // "Standard Edition".
            if ((Class.LoginDetails.CurrentRoleID == 2 || Class.LoginDetails.CurrentRoleID == 4) || (Class.LoginDetails.CurrentRoleID == 8))
            {
                EditionName.Visibility = Visibility.Hidden;
            }
            else
            {
                if (Class.PatientDetails.RoleID == 16)
                {
                    EditionName.Content = "Office Plus Edition";
                }
                else
                {
                    EditionName.Content = "Standard Edition";
                }
            }

            Title = Class.LoginDetails.ApplicationTitle;

            footer.Content = Class.LoginDetails.CopyRight;
            Title = Class.LoginDetails.ApplicationTitle;
            // The header changes to "Processing Data" when a run starts, and the failure path sets
            // it back to this text.
            textBoxHeader.Content = "Oximeter Results Upload";

        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Must run in Loaded rather than the constructor: the window handle used by the
            // message hook only exists once the window has been created. In the constructor it
            // would still be zero.
            InitializeAutoLogoffFeature();

            // Start on the first step: the loader and both processing grids are hidden and only
            // the primary grid is shown.
            this.Loader.Visibility = System.Windows.Visibility.Hidden;
            GridProcessing.Visibility = System.Windows.Visibility.Hidden;
            GridProcessingInfo.Visibility = System.Windows.Visibility.Hidden;
            GridPrimary.Visibility = System.Windows.Visibility.Visible;
            labelStatusUpdate.Content = string.Empty;

            // Reuse the size saved by the previous window: either maximized, or the exact height
            // and width it stored in LoginDetails.
            if (Class.LoginDetails.MaximizeWindow == 1)
                WindowState = WindowState.Maximized;
            else
            {
                this.Height = Class.LoginDetails.WindowHeight;
                this.Width = Class.LoginDetails.WindowWidth;
            }

            patientReadingID.Content = Class.PatientDetails.ReadingID;
            patientName.Content = Class.PatientDetails.Patient_Name;
            lblReadingID.Content = Class.PatientDetails.ReadingID;
            lblPatinetName.Content = Class.PatientDetails.Patient_Name;
            lblDeviceName.Content = Class.PatientDetails.DeviceName;
            lblDeviceSerialNumber.Content = Class.PatientDetails.DeviceSerialNumber;
            lblProcessingData.FontWeight = FontWeights.Normal;
            // Step indicator: the upload step is bold and fully opaque, and the processing step is
            // dimmed to 0.3. btnNext_Click and the failure path in RunWorkerCompleted flip these
            // same properties.
            lblOximeterResultsUpload.Opacity = 1;
            lblProcessingData.Opacity = 0.3;
            lblOximeterResultsUpload.FontWeight = FontWeights.Bold;

            // The first step's markers start as pending and the processing step's progress markers
            // start hidden. btnNext_Click swaps both pairs when a run starts.
            ell_Oxi.Visibility = System.Windows.Visibility.Visible; ;
            ell_Oxi_content.Visibility = System.Windows.Visibility.Visible;
            ell_Oxi_Complete.Visibility = System.Windows.Visibility.Hidden; ;
            ell_Oxi_Complete_Content.Visibility = System.Windows.Visibility.Hidden;
            ell_Processing.Visibility = System.Windows.Visibility.Visible; ;
            ell_Processing_Content.Visibility = System.Windows.Visibility.Visible; ;
            ell_Processing_Progress.Visibility = System.Windows.Visibility.Hidden;
            ell_Processing_Content_Progress.Visibility = System.Windows.Visibility.Hidden;

            // Delete any leftover status files. Otherwise a stale Completed.txt or Error.txt from
            // an earlier run would end the next poll loop immediately with the wrong outcome.
            string sStatusShowFileTransferCompleted = BasePath + "\\Completed.txt";
            string sStatusErrorFile = BasePath + "\\Error.txt";

            string strStatusUpdateFile = BasePath + "\\StatusUpdate.txt";
            string strStatusNoOfRecordsFile = BasePath + "\\StatusNoOfRecords.txt";
            string strStatusNoOfRecordsProcessedFile = BasePath + "\\StatusNoOfRecordsProcessed.txt";
            string strStatusFilesProcessedFile = BasePath + "\\StatusFilesProcessed.txt";

            if (File.Exists(sStatusShowFileTransferCompleted))
                File.Delete(sStatusShowFileTransferCompleted);

            if (File.Exists(sStatusErrorFile))
                File.Delete(sStatusErrorFile);

            if (File.Exists(strStatusUpdateFile))
                File.Delete(strStatusUpdateFile);

            if (File.Exists(strStatusNoOfRecordsFile))
                File.Delete(strStatusNoOfRecordsFile);

            if (File.Exists(strStatusNoOfRecordsProcessedFile))
                File.Delete(strStatusNoOfRecordsProcessedFile);

            if (File.Exists(strStatusFilesProcessedFile))
                File.Delete(strStatusFilesProcessedFile);

            // Device "21" is started without a port argument, so the port picker, refresh button
            // and port error are all hidden. Other devices list the serial ports currently
            // present.
            if (Class.PatientDetails.DeviceID == "21")
            {
                cmbComPorts.Visibility = System.Windows.Visibility.Hidden;
                lblCompPort.Visibility = System.Windows.Visibility.Hidden;
                btnRefreshCOMPorts.Visibility = System.Windows.Visibility.Hidden;
                lblCompPort_Error.Visibility = System.Windows.Visibility.Hidden;
            }
            else
            {
                cmbComPorts.Visibility = System.Windows.Visibility.Visible;
                lblCompPort.Visibility = System.Windows.Visibility.Visible;
                cmbComPorts.Items.Clear();
                foreach (string s in System.IO.Ports.SerialPort.GetPortNames())
                {
                    cmbComPorts.Items.Add(s);
                }

                // The first port is preselected. With no ports at all, Next is hidden and Refresh
                // plus the error label are shown; a successful refresh brings Next back.
                if (cmbComPorts.Items.Count != 0)
                {
                    cmbComPorts.SelectedIndex = 0;
                    btnRefreshCOMPorts.Visibility = System.Windows.Visibility.Hidden;
                    lblCompPort_Error.Visibility = System.Windows.Visibility.Hidden;
                }
                else
                {
                    btnNext.Visibility = System.Windows.Visibility.Hidden;
                    btnRefreshCOMPorts.Visibility = System.Windows.Visibility.Visible;
                    lblCompPort_Error.Visibility = System.Windows.Visibility.Visible;
                }
            }
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// ExitApplication is still true only when the user closes this window directly. A
        /// WindowResult of 1 from the confirmation dialog kills the helper and ends the process
        /// with code 0; any other result cancels the close.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (ExitApplication)
            {
                ErrorInfoWindow fw = new ErrorInfoWindow();
                fw.Owner = this;
                fw.Message = "Are you sure you want to close the application?";
                fw.Header = "Close";
                fw.WindowType = 1;
                fw.ShowDialog();

                if (fw.WindowResult == 1)
                {
                    Class.Common.KillProcessByName("POXUploadProcessing");
                    Environment.Exit(0);
                }
                else
                    e.Cancel = true;
            }
            else
            {
                // Navigation close: the handler is removed so later auto-logoff events no longer
                // reach this closed window. A new delegate over the same target and method
                // compares equal, so the removal matches the one added in
                // InitializeAutoLogoffFeature.
                Class.AutoLogOffHelper.ForceAutoLogOffEvent -= new Class.AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            }
        }

        /// <summary>
        /// The run only starts when KillProcessByName("DeviceAdmin") returns true. On false the
        /// user is asked to close that utility, and nothing else changes.
        /// </summary>
        private void btnNext_Click(object sender, RoutedEventArgs e)
        {
            if (!Class.Common.KillProcessByName("DeviceAdmin"))
            {
                ErrorInfoWindow fw = new ErrorInfoWindow();
                fw.Owner = this;
                fw.Header = "Error";
                fw.Message = "Please close the Device admin utility and try again.";
                fw.WindowType = 0;
                fw.ShowDialog();
            }
            else
            {
                // Any helper left running is ended before the status files are cleared and again
                // just before the new start, so only the instance started below writes them.
                Class.Common.KillProcessByName("POXUploadProcessing");

                bUploadStarted = true;
                textBoxHeader.Content = "Processing Data";
                // Save the window state for whichever window comes next. This happens here as well
                // as at the end of the run.
                if (WindowState == WindowState.Maximized)
                    Class.LoginDetails.MaximizeWindow = 1;
                else
                {
                    Class.LoginDetails.MaximizeWindow = 0;
                    Class.LoginDetails.WindowHeight = ActualHeight;
                    Class.LoginDetails.WindowWidth = ActualWidth;
                }

                // Only device "21" shows the file-processing bar and its two labels; for every
                // other device they are hidden.
                if (Class.PatientDetails.DeviceID != "21")
                {
                    ProcessFilesProgessBar.Visibility = System.Windows.Visibility.Hidden;
                    labelProcessedFiles.Visibility = System.Windows.Visibility.Hidden;
                    SecondLabel.Visibility = System.Windows.Visibility.Hidden;
                }


                // Cleared again on every start, because a failed run keeps this window open. Files
                // left from that attempt would otherwise be read by the new poll loop.
                string sStatusShowFileTransferCompleted = BasePath + "\\Completed.txt";
                string sStatusErrorFile = BasePath + "\\Error.txt";

                string strStatusUpdateFile = BasePath + "\\StatusUpdate.txt";
                string strStatusNoOfRecordsFile = BasePath + "\\StatusNoOfRecords.txt";
                string strStatusNoOfRecordsProcessedFile = BasePath + "\\StatusNoOfRecordsProcessed.txt";
                string strStatusFilesProcessedFile = BasePath + "\\StatusFilesProcessed.txt";

                if (File.Exists(sStatusShowFileTransferCompleted))
                    File.Delete(sStatusShowFileTransferCompleted);

                if (File.Exists(sStatusErrorFile))
                    File.Delete(sStatusErrorFile);

                if (File.Exists(strStatusUpdateFile))
                    File.Delete(strStatusUpdateFile);

                if (File.Exists(strStatusNoOfRecordsFile))
                    File.Delete(strStatusNoOfRecordsFile);

                if (File.Exists(strStatusNoOfRecordsProcessedFile))
                    File.Delete(strStatusNoOfRecordsProcessedFile);

                if (File.Exists(strStatusFilesProcessedFile))
                    File.Delete(strStatusFilesProcessedFile);

                this.Loader.Visibility = System.Windows.Visibility.Visible;

                // DoWork compares the value read from StatusFilesProcessed.txt with this Maximum
                // of 3 to decide when to report 100.
                ProcessFilesProgessBar.Maximum = 3;


                // Device "17" gets a moving indeterminate bar because DoWork never applies record
                // counts for it. Other devices start at Maximum 1 until StatusNoOfRecords.txt
                // supplies the real count.
                if (Class.PatientDetails.DeviceID != "17")
                {
                    CreateFilesProgessBar.Maximum = 1;
                }
                else
                {
                    CreateFilesProgessBar.IsIndeterminate = true;
                }

                imgCheck1.Visibility = System.Windows.Visibility.Hidden;
                imgCheck2.Visibility = System.Windows.Visibility.Hidden;
                btnNext.Visibility = System.Windows.Visibility.Hidden;
                btnPrev.Visibility = System.Windows.Visibility.Hidden;
                btnCancel.Visibility = System.Windows.Visibility.Hidden;

                ell_Oxi.Visibility = System.Windows.Visibility.Hidden; ;
                ell_Oxi_content.Visibility = System.Windows.Visibility.Hidden; ;
                ell_Oxi_Complete.Visibility = System.Windows.Visibility.Visible; ;
                ell_Oxi_Complete_Content.Visibility = System.Windows.Visibility.Visible;

                ell_Processing.Visibility = System.Windows.Visibility.Hidden; ;
                ell_Processing_Content.Visibility = System.Windows.Visibility.Hidden; ;
                ell_Processing_Content_Progress.Visibility = System.Windows.Visibility.Visible;
                ell_Processing_Progress.Visibility = System.Windows.Visibility.Visible;
                lblProcessingData.FontWeight = FontWeights.Bold;
                lblOximeterResultsUpload.FontWeight = FontWeights.Normal;
                lblProcessingData.Opacity = 1;


                Class.Common.KillProcessByName("POXUploadProcessing");


                // No console window is created for the helper. Its arguments are the device ID
                // alone for "21", otherwise the device ID followed by the quoted port name; for
                // example, device "5" on COM3 gives: 5 "COM3".
                sProcess = new Process();
                ProcessStartInfo poInfo = new ProcessStartInfo();
                poInfo.CreateNoWindow = true;
                poInfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "\\POXUploadProcessing.exe";

                if (Class.PatientDetails.DeviceID == "21")
                    poInfo.Arguments = Class.PatientDetails.DeviceID;
                else
                    poInfo.Arguments = Class.PatientDetails.DeviceID + " \"" + cmbComPorts.SelectedValue + "\"";

                sProcess.StartInfo = poInfo;
                sProcess.Start();

                // The processing grids replace the primary grid before the worker starts, so the
                // first status values land on visible controls.
                GridProcessing.Visibility = System.Windows.Visibility.Visible;
                GridProcessingInfo.Visibility = System.Windows.Visibility.Visible;
                GridPrimary.Visibility = System.Windows.Visibility.Hidden;
                // Removing a handler that is not attached does nothing. Remove-then-add therefore
                // leaves exactly one subscription of each, whether this is the first run or a
                // retry.
                BackgroundWorker1.DoWork -= new System.ComponentModel.DoWorkEventHandler(BackgroundWorker1_DoWork);
                BackgroundWorker1.RunWorkerCompleted -= new System.ComponentModel.RunWorkerCompletedEventHandler(BackgroundWorker1_RunWorkerCompleted);
                BackgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(BackgroundWorker1_DoWork);
                BackgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(BackgroundWorker1_RunWorkerCompleted);
                // WorkerReportsProgress must be true because DoWork calls ReportProgress;
                // BackgroundWorker throws InvalidOperationException otherwise.
                BackgroundWorker1.WorkerSupportsCancellation = true;
                BackgroundWorker1.WorkerReportsProgress = true;
                BackgroundWorker1.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Runs on a worker thread and polls about every 100 ms until Completed.txt appears or the
        /// failure test below breaks out. Every control access is marshalled back to the UI thread.
        /// </summary>
        private void BackgroundWorker1_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            Class.Common.LogActivity("Reading ID : " + Class.PatientDetails.ReadingID + " Data Extraction and Processing Started.");

            // Reset for this run, so a failure flag left from an earlier attempt cannot turn a
            // successful run into an error.
            bErrorInUpload = false;
            string sStatusShowFileTransferCompleted = BasePath + "\\Completed.txt";
            string sStatusErrorFile = BasePath + "\\Error.txt";
            string strStatusUpdateFile = BasePath + "\\StatusUpdate.txt";
            string strStatusNoOfRecordsFile = BasePath + "\\StatusNoOfRecords.txt";
            string strStatusNoOfRecordsProcessedFile = BasePath + "\\StatusNoOfRecordsProcessed.txt";
            string strStatusFilesProcessedFile = BasePath + "\\StatusFilesProcessed.txt";

            // Completed.txt, Error.txt or the helper's exit without Completed.txt ends this loop.
            // Completed.txt is tested first, so if both files exist the run counts as a success.
            while (!File.Exists(sStatusShowFileTransferCompleted))
            {
                // Failure if Error.txt exists, or if the helper has exited and Completed.txt is
                // still missing. The second Completed.txt test covers a helper that writes the
                // file and exits between the loop test and this line.
                if (File.Exists(sStatusErrorFile) || (sProcess.HasExited && !File.Exists(sStatusShowFileTransferCompleted)))
                {
                    Class.Common.LogActivity("Reading ID : " + Class.PatientDetails.ReadingID + " Something went wrong in Data Processing.");
                    Class.Common.LogLineBreak();
                    bErrorInUpload = true;
                    break;
                }

                string result = string.Empty;

                // BeginInvoke queues the UI update without waiting. The worker thread never
                // touches controls directly, and it keeps polling even while the UI thread is
                // busy.
                this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal, new Action(() =>
                {
                    if (File.Exists(strStatusUpdateFile))
                    {
                        // GetFileContent returns only the first line, and gives an empty or null
                        // result when the file cannot be read. In that case the label keeps its
                        // previous text.
                        result = GetFileContent(strStatusUpdateFile);
                        if (!string.IsNullOrEmpty(result))
                            labelStatusUpdate.Content = result;
                    }



                    // The record count is not applied for device "17", whose bar is indeterminate.
                    // Otherwise a first line of "250" makes the bar's Maximum 250.
                    if (File.Exists(strStatusNoOfRecordsFile))
                    {
                        if (Class.PatientDetails.DeviceID != "17")
                        {
                            result = string.Empty;
                            result = GetFileContent(strStatusNoOfRecordsFile);
                            if (!string.IsNullOrEmpty(result))
                                CreateFilesProgessBar.Maximum = Convert.ToInt32(result);
                        }
                    }

                    // The running record count becomes the bar's Value. With Maximum 250, a value
                    // of 125 shows the bar half full.
                    if (File.Exists(strStatusNoOfRecordsProcessedFile))
                    {
                        result = string.Empty;
                        result = GetFileContent(strStatusNoOfRecordsProcessedFile);

                        if (Class.PatientDetails.DeviceID != "17")
                        {
                            if (!string.IsNullOrEmpty(result))
                                CreateFilesProgessBar.Value = Convert.ToInt32(result);
                        }

                    }

                    // Once this file exists, record creation is treated as finished: the record
                    // bar is filled (except for "17") and the first check mark appears. The file's
                    // number then moves the file bar; for example, "3" reaches the Maximum of 3
                    // set in btnNext_Click.
                    if (File.Exists(strStatusFilesProcessedFile))
                    {
                        result = string.Empty;

                        if (Class.PatientDetails.DeviceID != "17")
                        {
                            CreateFilesProgessBar.Value = CreateFilesProgessBar.Maximum;
                        }

                        imgCheck1.Visibility = System.Windows.Visibility.Visible;
                        result = GetFileContent(strStatusFilesProcessedFile);
                        if (!string.IsNullOrEmpty(result))
                            ProcessFilesProgessBar.Value = Convert.ToInt32(result);

                        if (ProcessFilesProgessBar.Value == ProcessFilesProgessBar.Maximum)
                            BackgroundWorker1.ReportProgress(100);
                    }

                }));
                // The pause sets the poll rate. The ReportProgress(0) call needs
                // WorkerReportsProgress, which btnNext_Click turns on.
                System.Threading.Thread.Sleep(100);
                BackgroundWorker1.ReportProgress(0);
            }

            // Success is logged only when the loop ended because Completed.txt appeared without
            // any failure break.
            if (!bErrorInUpload)
            {
                Class.Common.LogActivity("Reading ID : " + Class.PatientDetails.ReadingID + " Data Processing Successful.");
                Class.Common.LogLineBreak();
            }

            BackgroundWorker1.ReportProgress(100);
        }

        /// <summary>
        /// Runs on the UI thread once DoWork returns, because the worker was started from the UI
        /// thread. On failure it shows the error; on success it moves to the session summary.
        /// </summary>
        private void BackgroundWorker1_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            this.Cursor = System.Windows.Input.Cursors.Hand;

            if (bErrorInUpload)
            {
                // Handles a failure only for a run started by Next and clears the flag so it is
                // handled once.
                if (bUploadStarted)
                {
                    bUploadStarted = false;
                    string sStatusErrorFile = BasePath + "\\Error.txt";
                    string sStatusErrorText = string.Empty;

                    // The error text is read with line breaks removed, and the file is deleted so
                    // the next attempt does not see it. A missing or empty file falls back to the
                    // generic message.
                    if (File.Exists(sStatusErrorFile))
                    {
                        sStatusErrorText = File.ReadAllText(sStatusErrorFile);
                        sStatusErrorText = sStatusErrorText.Replace("\r\n", "");
                        File.Delete(sStatusErrorFile);
                    }

                    if (string.IsNullOrEmpty(sStatusErrorText))
                        sStatusErrorText = "Something went wrong";

                    // Every control returns to its Window_Loaded state, with Next, Prev and Cancel
                    // visible again, so the user can retry or leave.
                    this.Loader.Visibility = System.Windows.Visibility.Hidden;
                    btnNext.Visibility = System.Windows.Visibility.Visible;
                    btnPrev.Visibility = System.Windows.Visibility.Visible;
                    btnCancel.Visibility = System.Windows.Visibility.Visible;
                    textBoxHeader.Content = "Oximeter Results Upload";
                    GridProcessing.Visibility = System.Windows.Visibility.Hidden;
                    GridProcessingInfo.Visibility = System.Windows.Visibility.Hidden;
                    GridPrimary.Visibility = System.Windows.Visibility.Visible;
                    lblProcessingData.FontWeight = FontWeights.Normal;
                    lblOximeterResultsUpload.FontWeight = FontWeights.Bold;

                    ell_Oxi.Visibility = System.Windows.Visibility.Visible;
                    ell_Oxi_content.Visibility = System.Windows.Visibility.Visible;
                    lblOximeterResultsUpload.Opacity = 1;
                    lblProcessingData.Opacity = 0.3;

                    ell_Oxi_Complete.Visibility = System.Windows.Visibility.Hidden;
                    ell_Oxi_Complete_Content.Visibility = System.Windows.Visibility.Hidden;

                    ell_Processing.Visibility = System.Windows.Visibility.Visible; ;
                    ell_Processing_Content.Visibility = System.Windows.Visibility.Visible; ;
                    ell_Processing_Progress.Visibility = System.Windows.Visibility.Hidden;
                    ell_Processing_Content_Progress.Visibility = System.Windows.Visibility.Hidden;

                    // Error text that contains an <error> element is parsed as XML, and the inner
                    // text of the root's first child becomes the message. For example,
                    // <error><msg>Port busy</msg></error> shows "Port busy". Setting XmlResolver
                    // to null means no external resources are resolved while loading.
                    if (sStatusErrorText.Contains("<error>"))
                    {
                        XmlDocument errorMessageXML = new XmlDocument();
                        errorMessageXML.XmlResolver = null;
                        errorMessageXML.LoadXml(sStatusErrorText);
                        XmlNode rootMessage = errorMessageXML.SelectSingleNode("error");
                        sStatusErrorText = rootMessage.FirstChild.InnerText;
                    }

                    ErrorInfoWindow fw = new ErrorInfoWindow();
                    // Any exception from assigning the owner is ignored, so the error dialog is
                    // still shown.
                    try { fw.Owner = this; }
                    catch { }
                    fw.Header = "Error";
                    fw.Message = sStatusErrorText;
                    fw.WindowType = 0;
                    fw.ShowDialog();
                }
            }
            else
            {
                // Only device "21" shows the second check mark. Its file-processing bar is the
                // only one that stays visible during the run.
                if (Class.PatientDetails.DeviceID == "21")
                {
                    imgCheck2.Visibility = System.Windows.Visibility.Visible;
                }

                // Cleared before Close so that Window_Closing only detaches auto-logoff and does
                // not ask to quit the application.
                ExitApplication = false;
                if (bUploadStarted)
                {
                    bUploadStarted = false;
                    if (WindowState == WindowState.Maximized)
                        Class.LoginDetails.MaximizeWindow = 1;
                    else
                    {
                        Class.LoginDetails.MaximizeWindow = 0;
                        Class.LoginDetails.WindowHeight = ActualHeight;
                        Class.LoginDetails.WindowWidth = ActualWidth;
                    }

                    // The summary window is owned by the shared parent screen rather than this
                    // window, which is about to close. It receives the current ReadingID.
                    ProvisionalSessionSummary provisionalSessionSummary = new ProvisionalSessionSummary();
                    provisionalSessionSummary.Owner = Class.ParentWindow.ParentScreen;
                    provisionalSessionSummary.ReadingID = Class.PatientDetails.ReadingID;
                    provisionalSessionSummary.Show();
                    Close();
                }
            }
        }

        private void CheckIfPOXUploadProcessingIsRunning()
        {
            while (Process.GetProcessesByName("POXUploadProcessing").Count() > 0)
            {
                //do nothing
            }
        }

        /// <summary>
        /// Goes back to TermsAndConditions. The window size is saved first and ExitApplication
        /// cleared so the close below does not ask to quit.
        /// </summary>
        private void btnPrev_Click(object sender, RoutedEventArgs e)
        {

            if (WindowState == WindowState.Maximized)
                Class.LoginDetails.MaximizeWindow = 1;
            else
            {
                Class.LoginDetails.MaximizeWindow = 0;
                Class.LoginDetails.WindowHeight = ActualHeight;
                Class.LoginDetails.WindowWidth = ActualWidth;
            }
            ExitApplication = false;

            TermsAndConditions fe = new TermsAndConditions();
            fe.Owner = Class.ParentWindow.ParentScreen;
            fe.Show();
            this.Visibility = System.Windows.Visibility.Hidden;
            Close();
        }

        /// <summary>
        /// A WindowResult of 1 confirms logout: the helper is killed, the size saved and the Login
        /// window opened under the parent screen before this one closes.
        /// </summary>
        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow fw = new ErrorInfoWindow();
            fw.Owner = this;
            fw.Message = "Are you sure you want to Logout?";
            fw.Header = "Logout";
            fw.WindowType = 1;
            fw.ShowDialog();

            if (fw.WindowResult == 1)
            {
                Class.Common.KillProcessByName("POXUploadProcessing");

                if (WindowState == WindowState.Maximized)
                    Class.LoginDetails.MaximizeWindow = 1;
                else
                {
                    Class.LoginDetails.MaximizeWindow = 0;
                    Class.LoginDetails.WindowHeight = ActualHeight;
                    Class.LoginDetails.WindowWidth = ActualWidth;
                }
                ExitApplication = false;

                Login lf = new Login();
                lf.Owner = Class.ParentWindow.ParentScreen;
                lf.Show();
                this.Visibility = System.Windows.Visibility.Hidden;
                Close();
            }
        }

        /// <summary>
        /// Tries to open the file for read and write with FileShare.None. Any failure, including
        /// another handle on the file, returns true; a missing file returns false.
        /// </summary>
        public bool FileInUse(string sFile)
        {
            FileStream fs;
            bool inUse = false;
            if (File.Exists(sFile))
            {
                try
                {
                    using (fs = new FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                    {
                    }
                }
                catch
                {
                    inUse = true;
                }
            }
            return inUse;
        }

        /// <summary>
        /// Opens with FileShare.Read, so the open fails while another process has the file open for
        /// writing. The error is swallowed and "" is returned, and the poll loop simply tries again
        /// on the next pass. An empty file yields null from ReadLine.
        /// </summary>
        public string GetFileContent(string FilePath)
        {
            var FileContent = "";
            try
            {
                using (FileStream fileStream = File.Open(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    using (StreamReader streamReader = new StreamReader(fileStream))
                    {
                        FileContent = streamReader.ReadLine();
                        return FileContent;
                    }
                }
            }
            catch (Exception)
            { }
            return FileContent;

        }

        /// <summary>
        /// A WindowResult of 1 confirms the cancel: the helper is killed and PatientSelection opens
        /// under the parent screen, with the window size saved first.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            ErrorInfoWindow fw = new ErrorInfoWindow();
            fw.Owner = this;
            fw.Message = "Are you sure you want to cancel out of the Overnight Oximetry upload wizard for " + Class.PatientDetails.Patient_Name + " and return back to the patient list?";
            fw.Header = "CANCEL";
            fw.WindowType = 1;
            fw.ShowDialog();

            if (fw.WindowResult == 1)
            {
                Class.Common.KillProcessByName("POXUploadProcessing");

                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    Class.LoginDetails.MaximizeWindow = 1;
                else
                {
                    Class.LoginDetails.MaximizeWindow = 0;
                    Class.LoginDetails.WindowHeight = ActualHeight;
                    Class.LoginDetails.WindowWidth = ActualWidth;
                }
                PatientSelection fp = new PatientSelection();
                fp.Owner = Class.ParentWindow.ParentScreen;
                fp.Show();
                this.Visibility = System.Windows.Visibility.Hidden;
                Close();
            }
        }

        /// <summary>
        /// Hooks this window's message procedure with Common.CallBackMethod, copies the session
        /// time into LogOffTime, subscribes AutoLogOffEvent and starts the timer. The subscription
        /// is removed in Window_Closing only on the navigation path.
        /// </summary>
        private void InitializeAutoLogoffFeature()
        {
            //To protect AutoLogOff code from other mouse movements
            System.Windows.Interop.HwndSource appWindowSource = System.Windows.Interop.HwndSource.FromHwnd(new System.Windows.Interop.WindowInteropHelper(this).Handle);
            appWindowSource.AddHook(new System.Windows.Interop.HwndSourceHook(Class.Common.CallBackMethod));
            //Add forcedLogoutEvent with a method
            Class.AutoLogOffHelper.LogOffTime = Class.LoginDetails.SessionTime;
            Class.AutoLogOffHelper.ForceAutoLogOffEvent += new Class.AutoLogOffHelper.ForceAutoLogOff(AutoLogOffEvent);
            Class.AutoLogOffHelper.StartAutoLogoffOption();

        }

        /// <summary>
        /// The warning is owned by this window unless MainWindow's ToString() equals
        /// "MireRa.LogOffWarning". A WindowResult of 0 saves the size, clears ExitApplication and
        /// moves to a new Login window.
        /// </summary>
        private void AutoLogOffEvent()
        {
            LogOffWarning lw = new LogOffWarning();
            if (System.Windows.Application.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                lw.Owner = this;
            lw.ShowDialog();


            if (lw.WindowResult == 0)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    Class.LoginDetails.MaximizeWindow = 1;
                else
                {
                    Class.LoginDetails.MaximizeWindow = 0;
                    Class.LoginDetails.WindowHeight = ActualHeight;
                    Class.LoginDetails.WindowWidth = ActualWidth;
                }
                Login lf = new Login();
                lf.Show();
                this.Visibility = System.Windows.Visibility.Hidden;
                Close();
            }
        }

        /// <summary>
        /// Re-reads the serial ports. Finding at least one selects the first and brings Next back;
        /// finding none keeps Next hidden and the refresh button and error label shown.
        /// </summary>
        private void btnRefreshCOMPorts_Click(object sender, RoutedEventArgs e)
        {
            cmbComPorts.Items.Clear();
            foreach (string s in System.IO.Ports.SerialPort.GetPortNames())
            {
                cmbComPorts.Items.Add(s);
            }

            if (cmbComPorts.Items.Count != 0)
            {
                cmbComPorts.SelectedIndex = 0;
                btnNext.Visibility = System.Windows.Visibility.Visible;
                btnRefreshCOMPorts.Visibility = System.Windows.Visibility.Hidden;
                lblCompPort_Error.Visibility = System.Windows.Visibility.Hidden;
            }
            else
            {
                btnNext.Visibility = System.Windows.Visibility.Hidden;
                btnRefreshCOMPorts.Visibility = System.Windows.Visibility.Visible;
                lblCompPort_Error.Visibility = System.Windows.Visibility.Visible;
            }
        }
    }
}
