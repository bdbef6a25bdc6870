/*
 * Shows a dialog for an order already on hold that either releases it now or moves its automatic
 * release date. backgroundWorker1 fetches the record by ReadingID from the ReleaseFromHold
 * endpoint into objReleaseOrderFromHold, and its completed handler shows the form in view mode.
 * Release posts the fetched record with a comment back to ReleaseFromHold through
 * backgroundWorker2. In edit mode, save checks the 30-day rule and posts a new
 * PlaceOrderOnHoldClass to PlaceOnHold through backgroundWorker3. Both posts take their body from
 * PostDataGlobal and report through HoldSuccess.
 */
using FontAwesome.WPF;
using Microsoft.Win32;
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Interop;
using MireRa.Class;
using System.Net.NetworkInformation;
using static System.Net.Mime.MediaTypeNames;
using System.Windows.Media.Animation;
using System.ComponentModel;
using Newtonsoft.Json;
using System.Security.Policy;
using Newtonsoft.Json.Linq;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for ReleaseOrderFromHold.xaml
    /// </summary>
    public partial class ReleaseOrderFromHold : Window
    {
        #region "Declaration"

        /// <summary>
        /// Must be set before the window loads; besides the GET query, it is parsed as an int for
        /// the date-change post and shown in both success messages.
        /// </summary>
        public string ReadingID;
        /// <summary>
        /// Null unless the GET gets an OK reply, and the load completed handler closes the window
        /// when it is null; the release post sends its inner record.
        /// </summary>
        private ReleaseOrderFromHoldRoot objReleaseOrderFromHold;
        BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        /// <summary>
        /// Body shared by both post workers; each click handler replaces it with a new
        /// StringBuilder just before starting its worker.
        /// </summary>
        private StringBuilder PostDataGlobal;
        BackgroundWorker backgroundWorker2 = new BackgroundWorker();
        /// <summary>
        /// Set by whichever post worker ran last. It is true only for a body of "true" in any
        /// letter case. Each completed handler reports success only when it is set.
        /// </summary>
        public bool HoldSuccess;
        /// <summary>
        /// Posts a changed release date to the PlaceOnHold endpoint, not to ReleaseFromHold.
        /// </summary>
        BackgroundWorker backgroundWorker3 = new BackgroundWorker();

        #endregion

        #region "Constructor"
        /// <summary>
        /// Call All controls during form loading
        /// </summary>
        public ReleaseOrderFromHold()
        {
            InitializeComponent();
        }
        #endregion

        #region "All Form and control Events"
        /// <summary>
        /// Form Loading Event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {

            this.ShowInTaskbar = false;
            MainGrid.Visibility = Visibility.Hidden;
            Loader.Visibility = Visibility.Visible;
            // Temporary lower bound for the calendar; the load completed handler replaces it with
            // the current hold release date.
            AutomaticReleaseDate.DisplayDateStart = DateTime.Now.AddDays(1).Date;

            //Create a backgroung worker to get data and load asynchronously.
            backgroundWorker1.DoWork += backgroundWorker1_DoWork;
            backgroundWorker1.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;

            //Create a backgroung worker to post the release asynchronously.
            backgroundWorker2.DoWork += backgroundWorker2_DoWork;
            backgroundWorker2.RunWorkerCompleted += backgroundWorker2_RunWorkerCompleted;
            backgroundWorker2.WorkerSupportsCancellation = true;
            backgroundWorker2.WorkerReportsProgress = true;

            //Create a backgroung worker to post the new release date asynchronously.
            backgroundWorker3.DoWork += backgroundWorker3_DoWork;
            backgroundWorker3.RunWorkerCompleted += backgroundWorker3_RunWorkerCompleted;
            backgroundWorker3.WorkerSupportsCancellation = true;
            backgroundWorker3.WorkerReportsProgress = true;

            // Starts the fetch only after all three workers are wired.
            backgroundWorker1.RunWorkerAsync();

        }
        
        /// <summary>
        /// Backgover worker to load data asynchronously
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            DataSet dsPatientOrder = new DataSet();

            //Call API Get Patient
            HttpClient client = new HttpClient();
            HttpResponseMessage res = new HttpResponseMessage();
            
            //Get API Authentication header
            client.DefaultRequestHeaders.Authorization = Common.GetAuthHeader();

            //Call API to get records
            res = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/ReleaseFromHold?readingID=" + ReadingID ?? "").Result;
            // A status other than OK leaves objReleaseOrderFromHold null, which the completed
            // handler treats as failure; an exception thrown through .Result reaches it as
            // e.Error.
            if (res.StatusCode == HttpStatusCode.OK)
            {
                //Read the content result
                string response = res.Content.ReadAsStringAsync().Result;

                //Deserialize the data to object
                objReleaseOrderFromHold = JObject.Parse(response).ToObject<ReleaseOrderFromHoldRoot>();
            }

            //Update progression
            backgroundWorker1.ReportProgress(100);
        }

        /// <summary>
        /// When asynchronous callback is complete show the loaded data
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // GetBaseException unwraps the AggregateException that .Result throws, so the dialog
            // shows the underlying message; the window then closes instead of showing empty
            // fields.
            if (e.Error != null || objReleaseOrderFromHold == null)
            {
                System.Windows.MessageBox.Show(e.Error != null ? e.Error.GetBaseException().Message : "Something went wrong. Please try again after some time.", "Error");
                Close();
                return;
            }
            ReadingIDValue.Content = objReleaseOrderFromHold.releaseOrderFromHold.ReadingID;
            PatientName.Content = objReleaseOrderFromHold.releaseOrderFromHold.Patient_FirstName + " " + objReleaseOrderFromHold.releaseOrderFromHold.Patient_LastName;
            // The calendar starts at the current release date, so it offers no earlier day;
            // Convert.ToDateTime parses the server's string with the current culture.
            AutomaticReleaseDate.DisplayDateStart = Convert.ToDateTime(objReleaseOrderFromHold.releaseOrderFromHold.HoldReleaseDate);
            // Picker and read-only text get the same MM/dd/yyyy string; the escaped slashes stay
            // literal whatever the culture's date separator is.
            AutomaticReleaseDate.Text = Convert.ToDateTime(objReleaseOrderFromHold.releaseOrderFromHold.HoldReleaseDate).ToString("MM\\/dd\\/yyyy");
            ViewReleaseDate.Text = Convert.ToDateTime(objReleaseOrderFromHold.releaseOrderFromHold.HoldReleaseDate).ToString("MM\\/dd\\/yyyy"); ;

            // View mode shows only the date text, Edit and Release. btnEditDate_Click and
            // btnCancelDate_Click swap these same six controls between the two modes.
            AutomaticReleaseDate.Visibility = Visibility.Hidden;
            btnCancelDate.Visibility = Visibility.Hidden;
            btnSaveAndKeepOnHold.Visibility = Visibility.Hidden;

            ViewReleaseDate.Visibility = Visibility.Visible;
            btnEditDate.Visibility = Visibility.Visible;
            btnReleaseFromHold.Visibility = Visibility.Visible;
            MainGrid.Visibility = Visibility.Visible;
            Loader.Visibility = Visibility.Hidden;
        }
        

        /// <summary>
        /// Release order from hold
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnReleaseFromHold_Click(object sender, RoutedEventArgs e)
        {
            string msg = string.Empty;
            
            // Releasing needs only a comment, because this path does not read the date picker.
            if (this.Comments.Text.Trim() == "")
            {
                msg = "'Add Comments' must not be left blank";
            }

            if (!string.IsNullOrEmpty(msg))
            {
                ErrorInfoWindow infodialog = new ErrorInfoWindow();
                infodialog.Owner = this;
                infodialog.Header = "Error";
                infodialog.Message = msg;
                infodialog.WindowType = 0;
                infodialog.ShowDialog();
            }
            else
            {
                // These buttons stay disabled until the post ends, so a second click cannot call
                // RunWorkerAsync on the busy worker, which would throw.
                this.btnReleaseFromHold.IsEnabled = false;
                this.btnCancel.IsEnabled = false;
                Loader.Visibility = Visibility.Visible;


                // The fetched record is sent back with only CustomerID and Comment changed, so its
                // HoldReleaseDate is the one the server returned, even if the picker was edited
                // and then cancelled.
                objReleaseOrderFromHold.releaseOrderFromHold.CustomerID = Convert.ToInt32(LoginDetails.CurrentCustomerID);
                objReleaseOrderFromHold.releaseOrderFromHold.Comment = Comments.Text;

                // Save the data for post
                System.Web.Script.Serialization.JavaScriptSerializer json = new System.Web.Script.Serialization.JavaScriptSerializer();
                json.MaxJsonLength = 2147483644;
                PostDataGlobal = new StringBuilder();
                PostDataGlobal.Append(json.Serialize(objReleaseOrderFromHold.releaseOrderFromHold));

                //Post release data
                backgroundWorker2.RunWorkerAsync();
                
            }
        }

        /// <summary>
        /// Backgover worker to post data asynchronously
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker2_DoWork(object sender, DoWorkEventArgs e)
        {
            // Unlike the worker in the place-on-hold window, this one has no try. Any failure,
            // including a non-success status raised by GetResponse as WebException, ends DoWork
            // and reaches the completed handler as e.Error.
            var request = WebRequest.Create(LoginDetails.APIBaseURL + "/api/app/ReleaseFromHold") as HttpWebRequest;
            request.ContentType = "application/json";
            request.Method = "POST";
            // set authorization api
            AuthenticationHeaderValue authenticationHeaderValue = Common.GetAuthHeader();
            request.Headers.Add("Authorization", authenticationHeaderValue.ToString());

            // Disposing the writer closes the request stream, which must happen before GetResponse
            // sends the request.
            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                writer.Write(PostDataGlobal);
                writer.Close();
            }

            // process result
            var result = string.Empty;

            using (var response = request.GetResponse() as HttpWebResponse)
            {
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    result = reader.ReadToEnd();
                    reader.Close();
                }
                // Only TRUE after upper-casing counts as success; any other body, including a
                // quoted "true", is shown as the error from this worker thread.
                if (result.ToUpper() == "TRUE")
                {
                    this.HoldSuccess = true;
                }
                else 
                {
                    this.HoldSuccess = false;
                    System.Windows.MessageBox.Show(result, "Error");
                }
                // Ensure the stream is closed
                response.Close();
            }

            //Update progression
            backgroundWorker2.ReportProgress(100);
        }

        /// <summary>
        /// When asynchronous callback is complete show the result and close the window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker2_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // A body other than "true" has already been shown; a failed request is shown here.
            // The buttons come back so the user can try again or cancel.
            if (e.Error != null || !HoldSuccess)
            {
                if (e.Error != null) System.Windows.MessageBox.Show(e.Error.Message, "Error");
                this.btnReleaseFromHold.IsEnabled = true;
                this.btnCancel.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
                return;
            }
            ErrorInfoWindow infodialog = new ErrorInfoWindow();
            infodialog.Owner = this;
            infodialog.Header = "Success";
            infodialog.Message = "Reading ID {0} has been manually released from hold.";
            // Uses the ReadingID field passed to the window, not the ID from the fetched record.
            infodialog.Message = infodialog.Message.Replace("{0}", ReadingID);
            infodialog.WindowType = 3;
            infodialog.ShowDialog();

            
            Loader.Visibility = Visibility.Hidden;
            // The window closes only on success; on failure it stays open so the user can retry.
            Close();
        }


        /// <summary>
        /// Change the hold release date and keep the order on hold
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSaveAndKeepOnHold_Click(object sender, RoutedEventArgs e)
        {
            string msg = string.Empty;

            // Both blank checks run so that their messages can be joined by a newline in one
            // dialog.
            if (this.AutomaticReleaseDate.Text.Trim() == "")
            {
                msg += "'Automatic Hold Release Date' must not be left blank";
            }
            
            if (this.Comments.Text.Trim() == "")
            {
                if (msg != "")
                {
                    msg += "\n";
                }
                msg += "'Add Comments' must not be left blank";
            }
            if (!string.IsNullOrEmpty(msg))
            {
                ErrorInfoWindow infodialog = new ErrorInfoWindow();
                infodialog.Owner = this;
                infodialog.Header = "Error";
                infodialog.Message = msg;
                infodialog.WindowType = 0;
                infodialog.ShowDialog();
            }
            else
            {
                // The rule is the same as when placing on hold: the cutoff is 30 days before the
                // Rx expiration, which is the order date plus RxExpirationDuration days. Example:
                // a duration of 60 from day 0 gives expiration on day 60 and a cutoff on day 30;
                // day 30 passes and day 31 is refused.
                DateTime ExpirationDate = objReleaseOrderFromHold.releaseOrderFromHold.TestOrderDate;
                ExpirationDate = ExpirationDate.AddDays(objReleaseOrderFromHold.releaseOrderFromHold.RxExpirationDuration);
                DateTime ValidityDatePassed = ExpirationDate;
                ValidityDatePassed = ValidityDatePassed.AddDays(-30);

                // Convert.ToDateTime parses the picker text with the current culture and throws on
                // the UI thread if it cannot.
                if (Convert.ToDateTime(AutomaticReleaseDate.Text).Date > ValidityDatePassed.Date)
                {
                    ErrorInfoWindow infodialog = new ErrorInfoWindow();
                    infodialog.Owner = this;
                    infodialog.Header = "Error";
                    infodialog.Message = "Hold Release date cannot be changed to " + AutomaticReleaseDate.Text + " as the date is within 30 days from the Rx Expiration Date of " +  ExpirationDate.Date + ". Please change the Hold Release Date to an earlier date."; ;
                    infodialog.WindowType = 0;
                    infodialog.ShowDialog();
                }
                else
                {
                    // Save, the date Cancel and the window Cancel stay disabled while the post runs.
                    this.btnSaveAndKeepOnHold.IsEnabled = false;
                    this.btnCancelDate.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    Loader.Visibility = Visibility.Visible;

                    // A fresh object is posted here, not the fetched record; only the four fields
                    // set below are assigned.
                    PlaceOrderOnHoldClass obj = new PlaceOrderOnHoldClass();
                    // ReadingID must be numeric text, since Convert.ToInt32 throws otherwise; a
                    // null string gives 0.
                    obj.ReadingID = Convert.ToInt32(ReadingID);
                    obj.CustomerID = Convert.ToInt32(LoginDetails.CurrentCustomerID);
                    obj.Comment = Comments.Text;
                    // The escaped slashes keep the same literal MM/dd/yyyy format as the
                    // place-on-hold post.
                    obj.HoldReleaseDate = Convert.ToDateTime(AutomaticReleaseDate.Text).ToString("MM\\/dd\\/yyyy");

                    // Save the data for post
                    System.Web.Script.Serialization.JavaScriptSerializer json = new System.Web.Script.Serialization.JavaScriptSerializer();
                    json.MaxJsonLength = 2147483644;
                    PostDataGlobal = new StringBuilder();
                    // PostDataGlobal now holds this body, replacing any earlier release body, and
                    // backgroundWorker3 reads it.
                    PostDataGlobal.Append(json.Serialize(obj));

                    //Post new release date
                    backgroundWorker3.RunWorkerAsync();
                }
            }

        }
        /// <summary>
        /// Backgover worker to post data asynchronously
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker3_DoWork(object sender, DoWorkEventArgs e)
        {
            // Goes to the same endpoint the place-on-hold window uses. As in backgroundWorker2
            // there is no try, so any failure reaches the completed handler as e.Error.
            var request = WebRequest.Create(LoginDetails.APIBaseURL + "/api/app/PlaceOnHold") as HttpWebRequest;
            request.ContentType = "application/json";
            request.Method = "POST";
            // set authorization api
            AuthenticationHeaderValue authenticationHeaderValue = Common.GetAuthHeader();
            request.Headers.Add("Authorization", authenticationHeaderValue.ToString());

            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                writer.Write(PostDataGlobal);
                writer.Close();
            }

            // process result
            var result = string.Empty;

            using (var response = request.GetResponse() as HttpWebResponse)
            {
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    result = reader.ReadToEnd();
                    reader.Close();
                }
                // Same success test as backgroundWorker2; this overwrites the shared HoldSuccess.
                if (result.ToUpper() == "TRUE")
                {
                    this.HoldSuccess = true;
                }
                else
                {
                    this.HoldSuccess = false;
                    System.Windows.MessageBox.Show(result, "Error");
                }
                // Ensure the stream is closed
                response.Close();
            }

            //Update progression
            backgroundWorker3.ReportProgress(100);
        }

        /// <summary>
        /// When asynchronous callback is complete show the result and close the window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker3_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // A body other than TRUE was already shown by the worker, and an exception is shown
            // here. All three buttons disabled by the save click come back so the user can retry
            // or cancel.
            if (e.Error != null || !HoldSuccess)
            {
                if (e.Error != null) System.Windows.MessageBox.Show(e.Error.Message, "Error");
                this.btnSaveAndKeepOnHold.IsEnabled = true;
                this.btnCancelDate.IsEnabled = true;
                this.btnCancel.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
                return;
            }
            ErrorInfoWindow infodialog = new ErrorInfoWindow();
            infodialog.Owner = this;
            infodialog.Header = "Success";
            infodialog.Message = "Automatic Hold Release Date has been successfully changed to {0} for Reading ID {1}.";
            // {1} is replaced first and then {0}; the date shown is the picker text as it stands,
            // not the formatted string that was posted.
            infodialog.Message = infodialog.Message.Replace("{1}", ReadingID).Replace("{0}", AutomaticReleaseDate.Text);
            infodialog.WindowType = 3;
            infodialog.ShowDialog();


            Loader.Visibility = Visibility.Hidden;
            Close();
        }

        /// <summary>
        /// Close window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
        /// <summary>
        /// Enters edit mode: shows the picker with Save and Cancel date, and hides the read-only
        /// date, Edit and Release. Nothing is reset, so the picker keeps whatever was last chosen.
        /// </summary>
        private void btnEditDate_Click(object sender, RoutedEventArgs e)
        {
            AutomaticReleaseDate.Visibility = Visibility.Visible;
            btnCancelDate.Visibility = Visibility.Visible;
            btnSaveAndKeepOnHold.Visibility = Visibility.Visible;

            ViewReleaseDate.Visibility = Visibility.Hidden;
            btnEditDate.Visibility = Visibility.Hidden;
            btnReleaseFromHold.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Leaves edit mode by reversing btnEditDate_Click. The picker's text is not restored, so a
        /// later edit starts from the last choice, while Release still sends the fetched date.
        /// </summary>
        private void btnCancelDate_Click(object sender, RoutedEventArgs e)
        {
            AutomaticReleaseDate.Visibility = Visibility.Hidden;
            btnCancelDate.Visibility = Visibility.Hidden;
            btnSaveAndKeepOnHold.Visibility = Visibility.Hidden;

            ViewReleaseDate.Visibility = Visibility.Visible;
            btnEditDate.Visibility = Visibility.Visible;
            btnReleaseFromHold.Visibility = Visibility.Visible;
        }

        #endregion

    }
}
