/*
 * WPF window offering two ways out after a crash: send an error report and then quit, or just
 * quit; both end the process with exit code 0.
 */
using System;
using System.Windows;
using MireRa.Class;

namespace MireRa
{
    public partial class CrashReport : Window
    {
        public CrashReport()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {

        }

        private void btnReport_Click(object sender, RoutedEventArgs e)
        {
            MireRa.Class.Common.SendErrorReport();
            // Exit runs only after SendErrorReport returns, and it ends any work that call leaves
            // running.
            Environment.Exit(0);
        }

        private void btnErrorOk_Click(object sender, RoutedEventArgs e)
        {
            Environment.Exit(0);
        }
    }
}
