/*
 * Pairs an hours combo box with a button: a click parses the selected text into ProfoxHours, then
 * re-raises the click through this control's own Click event.
 */
namespace MireRa
{
    using System.Windows;
    using System.Windows.Controls;
    using System;

    /// <summary>
    /// Interaction logic for ucButtonComboBox.xaml
    /// </summary>
    public partial class ucButtonComboBox : UserControl
    {
        public int ProfoxHours;
        public event RoutedEventHandler Click;
        public ucButtonComboBox()
        {
            InitializeComponent();
            // Starting on the first item gives Text a value before any click parses it.
            cmbProfoxHours.SelectedIndex = 0;
        }

        private void btnProfoxHourly_Click(object sender, RoutedEventArgs e)
        {
            ProfoxHours = Convert.ToInt32(cmbProfoxHours.Text);

            if (Click != null)
            {
                Click(this, e);
            }
        }

    }
}
