/*
 * Shows a dialog that puts one reading's order on hold until an automatic release date. On load,
 * backgroundWorker1 fetches the order by ReadingID from the PlaceOnHold endpoint into
 * objPlaceOrderOnHold, and its completed handler fills the labels or closes the window if nothing
 * came back. The place-on-hold button checks the inputs and the 30-day rule, then writes the date,
 * comment and customer into that same object. It serializes the object into PostDataGlobal and
 * starts backgroundWorker2, which POSTs it and sets HoldSuccess from the reply. PostDataGlobal
 * must be filled before backgroundWorker2 starts.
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
    /// Interaction logic for PlaceOrderOnHold.xaml
    /// </summary>
    public partial class PlaceOrderOnHold : Window
    {
        #region "Declaration"

        /// <summary>
        /// Must be set before the window loads, since Window_Loaded starts the fetch at once; it
        /// also appears in the date-rule error message.
        /// </summary>
        public string ReadingID;
        /// <summary>
        /// Stays null unless backgroundWorker1 gets an OK reply, and the load completed handler
        /// closes the window in that case; the click handler later updates this same object and
        /// posts its inner record.
        /// </summary>
        private placeOrderOnHoldRoot objPlaceOrderOnHold;
        BackgroundWorker backgroundWorker1 = new BackgroundWorker();
        /// <summary>
        /// JSON body built by the click handler on the UI thread and read by
        /// backgroundWorker2_DoWork; each attempt creates a new StringBuilder, so it holds only the
        /// latest body.
        /// </summary>
        private StringBuilder PostDataGlobal;
        BackgroundWorker backgroundWorker2 = new BackgroundWorker();
        /// <summary>
        /// Set by backgroundWorker2 after the POST. It is true only when the body is "true" in any
        /// letter case. The completed handler reports success only when it is set.
        /// </summary>
        public bool HoldSuccess;

        #endregion

        #region "Constructor"
        /// <summary>
        /// Call All controls during form loading
        /// </summary>
        public PlaceOrderOnHold()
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
            // The form stays hidden behind the loader until the fetched order has been filled in
            // by backgroundWorker1_RunWorkerCompleted.
            MainGrid.Visibility = Visibility.Hidden;
            Loader.Visibility = Visibility.Visible;
            // Defaults the release date to tomorrow, and the next line starts the calendar at
            // tomorrow as well.
            AutomaticReleaseDate.Text = DateTime.Now.AddDays(1).Date.ToString();
            AutomaticReleaseDate.DisplayDateStart = DateTime.Now.AddDays(1).Date;
            AutomaticReleaseDate.IsTodayHighlighted= true;

            //Create a backgroung worker to get data and load asynchronously.
            backgroundWorker1.DoWork += backgroundWorker1_DoWork;
            backgroundWorker1.RunWorkerCompleted += backgroundWorker1_RunWorkerCompleted;
            backgroundWorker1.WorkerSupportsCancellation = true;
            backgroundWorker1.WorkerReportsProgress = true;

            //Create a backgroung worker to post data asynchronously.
            backgroundWorker2.DoWork += backgroundWorker2_DoWork;
            backgroundWorker2.RunWorkerCompleted += backgroundWorker2_RunWorkerCompleted;
            backgroundWorker2.WorkerSupportsCancellation = true;
            backgroundWorker2.WorkerReportsProgress = true;

            // Starts the fetch only after both workers are wired, so its completion reaches
            // backgroundWorker1_RunWorkerCompleted.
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
            res = client.GetAsync(LoginDetails.APIBaseURL + "/api/app/PlaceOnHold?readingID=" + ReadingID ?? "").Result;
            // Any status other than OK leaves objPlaceOrderOnHold null, which the completed
            // handler treats as failure; an exception thrown through .Result reaches it as e.Error
            // instead.
            if (res.StatusCode == HttpStatusCode.OK)
            {
                //Read the content result
                string response = res.Content.ReadAsStringAsync().Result;

                //Deserialize the data to object
                objPlaceOrderOnHold = JObject.Parse(response).ToObject<placeOrderOnHoldRoot>();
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
            // Because .Result wraps failures in an AggregateException, GetBaseException unwraps it
            // to the innermost message; the window then closes rather than showing an empty form.
            if (e.Error != null || objPlaceOrderOnHold == null)
            {
                System.Windows.MessageBox.Show(e.Error != null ? e.Error.GetBaseException().Message : "Something went wrong. Please try again after some time.", "Error");
                Close();
                return;
            }
            // Both labels come from the server's record, not from the ReadingID field passed in.
            ReadingIDValue.Content = objPlaceOrderOnHold.placeOrderOnHold.ReadingID;
            PatientName.Content = objPlaceOrderOnHold.placeOrderOnHold.Patient_FirstName + " " + objPlaceOrderOnHold.placeOrderOnHold.Patient_LastName;

            MainGrid.Visibility = Visibility.Visible;
            Loader.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Place order on hold
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnPlaceOnHold_Click(object sender, RoutedEventArgs e)
        {
            string msg = string.Empty;

            // Both blank checks run so that both messages can appear in one dialog; a blank date
            // and a blank comment give two lines joined by a newline.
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
                // Rx expiration is the order date plus RxExpirationDuration days, and the cutoff
                // is 30 days before that. Example: an order on day 0 with a duration of 90 expires
                // on day 90, so the cutoff is day 60; a release date of day 60 passes and day 61
                // is rejected, since only date parts are compared.
                DateTime ExpirationDate = objPlaceOrderOnHold.placeOrderOnHold.TestOrderDate;
                ExpirationDate = ExpirationDate.AddDays(objPlaceOrderOnHold.placeOrderOnHold.RxExpirationDuration);
                DateTime ValidityDatePassed = ExpirationDate;
                ValidityDatePassed = ValidityDatePassed.AddDays(-30);

                // Convert.ToDateTime parses the picker text with the current culture and throws on
                // the UI thread if it cannot.
                if (Convert.ToDateTime(AutomaticReleaseDate.Text).Date > ValidityDatePassed.Date)
                {
                    ErrorInfoWindow infodialog = new ErrorInfoWindow();
                    infodialog.Owner = this;
                    infodialog.Header = "Error";
                    infodialog.Message = "Reading ID " + ReadingID + " cannot be placed on hold as the Hold Release date of " + AutomaticReleaseDate.Text + " is within 30 days from the Rx Expiration Date of " +  ExpirationDate.Date + ". Please change the Automatic Hold Release Date to an earlier date.";
                    infodialog.WindowType = 0;
                    infodialog.ShowDialog();
                }
                else
                {
                    // Both buttons stay disabled while the post runs, so a second click cannot
                    // call RunWorkerAsync on the busy worker, which would throw; the completed
                    // handler re-enables them only on failure.
                    this.btnPlaceOnHold.IsEnabled = false;
                    this.btnCancel.IsEnabled = false;
                    Loader.Visibility = Visibility.Visible;

                    objPlaceOrderOnHold.placeOrderOnHold.CustomerID = Convert.ToInt32(LoginDetails.CurrentCustomerID);
                    // The escaped slashes are literal, so the date is always MM/dd/yyyy even where
                    // the culture's date separator differs; the success message later shows this
                    // same string.
                    objPlaceOrderOnHold.placeOrderOnHold.HoldReleaseDate = Convert.ToDateTime(AutomaticReleaseDate.Text).ToString("MM\\/dd\\/yyyy");
                    objPlaceOrderOnHold.placeOrderOnHold.Comment = Comments.Text;

                    // Save the data for post
                    System.Web.Script.Serialization.JavaScriptSerializer json = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // Raises the serializer's length limit so a large record does not make
                    // Serialize throw.
                    json.MaxJsonLength = 2147483644;
                    PostDataGlobal = new StringBuilder();
                    // The body is the inner placeOrderOnHold record, not the root object returned
                    // by the GET.
                    PostDataGlobal.Append(json.Serialize(objPlaceOrderOnHold.placeOrderOnHold));

                    //Post hold data
                    backgroundWorker2.RunWorkerAsync();
                }
            }
        }
        /// <summary>
        /// Backgover worker to post data asynchronously
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void backgroundWorker2_DoWork(object sender, DoWorkEventArgs e)
        {
            var request = WebRequest.Create(LoginDetails.APIBaseURL + "/api/app/PlaceOnHold") as HttpWebRequest;
            request.ContentType = "application/json";
            request.Method = "POST";
            // set authorization api
            AuthenticationHeaderValue authenticationHeaderValue = Common.GetAuthHeader();
            // The header value is the scheme and parameter from GetAuthHeader formatted as one
            // string, because HttpWebRequest takes it as plain text.
            request.Headers.Add("Authorization", authenticationHeaderValue.ToString());
            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                // Disposing the writer closes the request stream, which must happen before
                // GetResponse sends the request.
                writer.Write(PostDataGlobal);
                writer.Close();
            }

            // process result
            var result = string.Empty;
            // Only the response part is guarded. A failure while opening or writing the request
            // escapes to e.Error. A failure here, including a non-success status that GetResponse
            // raises as WebException, is logged and shown, and HoldSuccess stays false because a
            // success always closes the window.
            try
            {
                using (var response = request.GetResponse() as HttpWebResponse)
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        result = reader.ReadToEnd();
                        reader.Close();
                    }
                    // Only a body that reads TRUE after upper-casing counts; any other text,
                    // including a JSON-quoted "true" or one with surrounding whitespace, is shown
                    // as the error.
                    if (result.ToUpper() == "TRUE")
                    {
                        this.HoldSuccess = true;
                    }
                    else
                    {
                        this.HoldSuccess = false;
                        // Shown from the worker thread, before the completed handler runs.
                        System.Windows.MessageBox.Show(result, "Error");
                    }

                    // Ensure the stream is closed
                    response.Close();
                }
            }
            catch (Exception ex)
            {
                Common.LogActivity(ex.Message);
                System.Windows.MessageBox.Show(ex.Message);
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
            // A failed post has already been shown, except an error before the response, shown
            // here. The buttons come back so the user can try again or cancel.
            if (e.Error != null || !HoldSuccess)
            {
                if (e.Error != null) System.Windows.MessageBox.Show(e.Error.Message, "Error");
                this.btnPlaceOnHold.IsEnabled = true;
                this.btnCancel.IsEnabled = true;
                Loader.Visibility = Visibility.Hidden;
                return;
            }
            // Reached only after a TRUE reply; the message is filled from the posted object, so it
            // shows the MM/dd/yyyy string that was sent.
            ErrorInfoWindow infodialog = new ErrorInfoWindow();
            infodialog.Owner = this;
            infodialog.Header = "Success";
            infodialog.Message = "Reading ID {0}  has been successfully placed on a temporary Hold with an Automatic Hold Release Date of {1}.";
            infodialog.Message = infodialog.Message.Replace("{0}", objPlaceOrderOnHold.placeOrderOnHold.ReadingID.ToString()).Replace("{1}", objPlaceOrderOnHold.placeOrderOnHold.HoldReleaseDate);
            infodialog.WindowType = 3;
            infodialog.ShowDialog();


            Loader.Visibility = Visibility.Hidden;
            // The window closes only on success; the failure path keeps it open with its inputs
            // intact.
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
        #endregion

    }
}
