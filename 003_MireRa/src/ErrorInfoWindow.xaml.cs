/*
 * Shows one message in one of four panels: error, confirmation, warning or success. A caller sets
 * Header, Message and WindowType before the window loads, then reads WindowResult after it closes
 * to learn whether the yes button was pressed.
 */
using System.Windows;
using System.Windows.Controls;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for ErrorInfoWindow.xaml
    /// </summary>
    public partial class ErrorInfoWindow : Window
    {
        public string Header;
        public string Message;
        /// <summary>
        /// Picks the panel at load: 0 error, 1 confirmation, 2 warning, 3 success. Any other value
        /// leaves every panel as the XAML sets it and fills in no text.
        /// </summary>
        public int WindowType;
        /// <summary>
        /// Stays at its starting value of 0 unless btnYes is clicked, which sets it to 1 just
        /// before closing. Closing through any other button leaves it unchanged.
        /// </summary>
        public int WindowResult;
        public ErrorInfoWindow()
        {
            InitializeComponent();
        }
        private void button_Click(object sender, RoutedEventArgs e)

        {

            Close();

        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // This runs on Loaded, so the public fields must be set before Show or ShowDialog.
            // Values assigned after load are never copied into the labels.
            if (WindowType == 0)
            {
                ErrorGrid.Visibility = Visibility.Visible; WarningGrid.Visibility = Visibility.Hidden;
                ConfirmationGrid.Visibility = Visibility.Hidden; SuccessGrid.Visibility = Visibility.Hidden;
                Headererroewindow.Content = Header;
                labelErrorDescription.Text = Message;
            }
            else if (WindowType == 1)
            {
                ErrorGrid.Visibility = Visibility.Hidden; WarningGrid.Visibility = Visibility.Hidden;
                ConfirmationGrid.Visibility = Visibility.Visible; SuccessGrid.Visibility = Visibility.Hidden;
                Headerconfirmationwindow.Content = Header;
                labelConfirmMessgae.Text = Message;
            }
            else if (WindowType == 2)
            {
                ErrorGrid.Visibility = Visibility.Hidden; WarningGrid.Visibility = Visibility.Visible;
                ConfirmationGrid.Visibility = Visibility.Hidden; SuccessGrid.Visibility = Visibility.Hidden;
                headerWarninglabel.Content = Header;
                labelWarningMeassage.Text = Message;

            }
            else if (WindowType == 3)
            {
                ErrorGrid.Visibility = Visibility.Hidden; WarningGrid.Visibility = Visibility.Hidden;
                ConfirmationGrid.Visibility = Visibility.Hidden; SuccessGrid.Visibility = Visibility.Visible;
                headerSuccess.Content = Header;
                labelSucess.Text = Message;
            }

        }

        private void btnYes_Click(object sender, RoutedEventArgs e)
        {
            WindowResult = 1;
            Close();
        }

        private void btnOk_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
   
}
