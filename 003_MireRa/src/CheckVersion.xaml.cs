/*
 * Shows either an error panel or an update panel, chosen by WindowType, which the caller sets
 * before the window loads. It can also download a setup program and run it. The Yes and OK
 * handlers pick a target folder: the roaming application-data folder, or a folder the user browses
 * to when that one is missing. They then swap the visible panel for the download panel and start
 * an asynchronous WebClient download from LoginDetails.SetupFileURL. Progress events update a
 * percentage label. When the download completes, the file is launched and the process exits; a
 * failed download shows its message and closes only this window.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Windows;
using MireRa.Class;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for CheckVersion.xaml
    /// </summary>
    public partial class CheckVersion : Window
    {
        /// <summary>
        /// The caller sets these public fields before showing the window; Header and Message fill
        /// whichever panel WindowType selects.
        /// </summary>
        public string LatestVersion, Header, Message;
        public List<string> ReleaseNotes;
        /// <summary>
        /// A WindowType of 0 shows the error panel and 1 shows the update panel; any other value
        /// only hides the download panel.
        /// </summary>
        public int WindowType, WindowResult;
        /// <summary>
        /// Set when a download starts and read again by the completion handler, so the file that is
        /// launched is the same file that was written.
        /// </summary>
        string DownloadFile;
        public CheckVersion()
        {
            InitializeComponent();
            ShowInTaskbar = false;
        }

        private void button_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The download panel stays hidden until a target folder is known.
            DWNDGrid.Visibility = Visibility.Hidden;

            if (WindowType == 0)
            {
                ErrorGrid.Visibility = Visibility.Visible;
                WarningGrid.Visibility = Visibility.Hidden;
                Headererroewindow.Content = Header;
                labelErrorDescription.Text = Message;
            }
            else if (WindowType == 1)
            {
                ErrorGrid.Visibility = Visibility.Hidden;
                WarningGrid.Visibility = Visibility.Visible;
                headerWarninglabel.Content = Header;
                labelWarningMeassage.Text = Message;

                // The release notes shown come from LoginDetails.ReleaseNotes, one per line;
                // TrimEnd drops the trailing newline, so ["a","b"] becomes "a\nb\n" and then
                // "a\nb".
                string releaseNotes = "";
                foreach (string eachReleaseNotes in LoginDetails.ReleaseNotes)
                {
                    releaseNotes = releaseNotes + eachReleaseNotes + "\n";
                }
                releaseNotes = releaseNotes.TrimEnd('\n');
                labelReleaseNotes.Text = releaseNotes;


                // Users who are not administrators get the OK button and a message label instead
                // of the Yes/No choice.
                if (!LoginDetails.IsAdministratorUser)
                {
                    btnYes.Visibility = Visibility.Hidden;
                    btnNo.Visibility = Visibility.Hidden;
                    btnOK.Visibility = Visibility.Visible;
                    labelMsg.Visibility = Visibility.Visible;
                }
            }
        }
        private void btnYes_Click(object sender, RoutedEventArgs e)
        {
            // If the ApplicationData folder does not exist, the user is asked for a folder
            // instead.
            string SetupFilePath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            if (!Directory.Exists(SetupFilePath))
            {
                using (var dialog = new System.Windows.Forms.FolderBrowserDialog())
                {
                    // The dialog result is not checked; only a non-empty SelectedPath decides
                    // whether the download starts, otherwise the update panel is shown again.
                    System.Windows.Forms.DialogResult result = dialog.ShowDialog();
                    if (!string.IsNullOrEmpty(dialog.SelectedPath))
                    {
                        WarningGrid.Visibility = Visibility.Hidden;
                        DWNDGrid.Visibility = Visibility.Visible;
                        btnDownload_Click(dialog.SelectedPath);
                    }
                    else
                    {
                        WarningGrid.Visibility = Visibility.Visible;
                        DWNDGrid.Visibility = Visibility.Hidden;
                    }
                }
            }
            else
            {
                WarningGrid.Visibility = Visibility.Hidden;
                DWNDGrid.Visibility = Visibility.Visible;
                btnDownload_Click(SetupFilePath);
            }
        }

        /// <summary>
        /// Same flow as btnYes_Click, but it hides or restores the error panel rather than the
        /// update panel.
        /// </summary>
        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            string SetupFilePath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            if (!Directory.Exists(SetupFilePath))
            {
                using (var dialog = new System.Windows.Forms.FolderBrowserDialog())
                {
                    System.Windows.Forms.DialogResult result = dialog.ShowDialog();
                    if (!string.IsNullOrEmpty(dialog.SelectedPath))
                    {
                        ErrorGrid.Visibility = Visibility.Hidden;
                        DWNDGrid.Visibility = Visibility.Visible;
                        btnDownload_Click(dialog.SelectedPath);
                    }
                    else
                    {
                        ErrorGrid.Visibility = Visibility.Visible;
                        DWNDGrid.Visibility = Visibility.Hidden;
                    }
                }
            }
            else
            {
                ErrorGrid.Visibility = Visibility.Hidden;
                DWNDGrid.Visibility = Visibility.Visible;
                btnDownload_Click(SetupFilePath);
            }
        }

        private void btnDownload_Click(string selectedPath)
        {
            // The installer is always written as setup.exe directly inside the chosen folder.
            DownloadFile = selectedPath + @"\setup.exe";
            WebClient client = new WebClient();
            client.DownloadProgressChanged += new DownloadProgressChangedEventHandler(client_DownloadProgressChanged);
            client.DownloadFileCompleted += new System.ComponentModel.AsyncCompletedEventHandler(client_DownloadFileCompleted);
            // DownloadFileAsync returns at once; the progress and completion handlers run later
            // and update controls of this window.
            client.DownloadFileAsync(new Uri(LoginDetails.SetupFileURL), DownloadFile);
        }


        private void client_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            // Both counts are turned into doubles so the division is floating-point; 512 of 2048
            // bytes gives 25.
            var bytesReceived = double.Parse(e.BytesReceived.ToString());
            var totalBytes = double.Parse(e.TotalBytesToReceive.ToString());

            var downloadPercentage = (bytesReceived / totalBytes) * 100;
            // Truncate drops the fraction, so 99.9 shows as "Download - 99 %".
            RecommendedProgress.Content = "Download - " + int.Parse(Math.Truncate(downloadPercentage).ToString()) + " %";
        }

        private void client_DownloadFileCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            // On a download error, only this window closes and the rest of the application keeps
            // running.
            if (e.Error != null)
            {
                MessageBox.Show(e.Error.Message, "Error");
                this.Close();
                return;
            }
            // Starts the downloaded installer, then ends this process with exit code 0.
            System.Diagnostics.ProcessStartInfo Info = new System.Diagnostics.ProcessStartInfo(DownloadFile);
            System.Diagnostics.Process.Start(Info);

            System.Environment.Exit(0);
        }

        /// <summary>
        /// Aborting ends the whole process, not just this window.
        /// </summary>
        private void button_AbortDwndClick(object sender, RoutedEventArgs e)
        {
            System.Environment.Exit(0);
        }

    }
}
