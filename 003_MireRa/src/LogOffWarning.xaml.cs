/*
 * Shows a countdown that closes the dialog after LoginDetails.Counter one-second ticks with
 * WindowResult 0, unless the button is clicked first. The button sets WindowResult to 1 and resets
 * and restarts the auto-logoff timing in AutoLogOffHelper before closing. The owner reads
 * WindowResult once ShowDialog returns.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for LogOffWarning.xaml
    /// </summary>
    public partial class LogOffWarning : Window
    {
        /// <summary>
        /// 0 after the countdown runs out or any close other than the button, 1 after the button.
        /// </summary>
        public int WindowResult;

        int timerTickCount = 0;
        DispatcherTimer timer;

        public LogOffWarning()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Counter.Text = Class.LoginDetails.Counter.ToString();
            WindowResult = 0;
            timer = new DispatcherTimer();
            timer.Interval = new TimeSpan(0, 0, 1);
            timer.Tick += Timer_Tick;
            timer.Start();
            // Stops the timer however the window closes, so no tick runs against a closed window.
            Closed += (s, args) => timer.Stop();
        }

        bool hasSelectionChanged = false;

        private void Timer_Tick(object sender, EventArgs e)
        {
            DispatcherTimer timer = (DispatcherTimer)sender;

            // With Counter 30, the thirtieth tick, about 30 seconds in, closes the window.
            if (++timerTickCount == Class.LoginDetails.Counter)
            {
                Counter.Text = "Logging Off";
                timer.Stop();
                WindowResult = 0;
                Close();
            }

            Counter.Text = (Class.LoginDetails.Counter - timerTickCount).ToString();
        }

        private void button_Click(object sender, RoutedEventArgs e)
        {
            WindowResult = 1;
            Class.AutoLogOffHelper.ResetLogoffTimer();
            Class.AutoLogOffHelper.StartAutoLogoffOption();
            Close();
        }
    }
}
