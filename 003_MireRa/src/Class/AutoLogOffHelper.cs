using System;
using System.Windows.Threading;

namespace MireRa.Class
{
    /// <summary>
    /// The idle clock behind auto-logoff. Each screen subscribes on load and starts the clock;
    /// input on a screen restarts it (Common.CallBackMethod), and after LogOffTime minutes without
    /// input the event is raised once, on the UI thread, with the clock stopped.
    /// </summary>
    static class AutoLogOffHelper
    {
        public delegate void ForceAutoLogOff();

        public static event ForceAutoLogOff ForceAutoLogOffEvent;

        /// <summary>
        /// Minutes without input before ForceAutoLogOffEvent.
        /// </summary>
        public static int LogOffTime;

        private static DispatcherTimer timer;

        /// <summary>
        /// Starts the clock, or starts it again from zero when it runs already.
        /// </summary>
        public static void StartAutoLogoffOption()
        {
            if (timer == null)
            {
                timer = new DispatcherTimer();
                timer.Tick += Timer_Tick;
            }
            timer.Stop();
            timer.Interval = TimeSpan.FromMinutes(LogOffTime);
            timer.Start();
        }

        /// <summary>
        /// Restarts a running clock from zero; a stopped one stays stopped.
        /// </summary>
        public static void ResetLogoffTimer()
        {
            if (timer != null && timer.IsEnabled)
            {
                timer.Stop();
                timer.Start();
            }
        }

        private static void Timer_Tick(object sender, EventArgs e)
        {
            timer.Stop();
            ForceAutoLogOffEvent?.Invoke();
        }
    }
}
