/*
 * Lets the user pick one test device for the current patient from a grid of up to fifteen image
 * buttons, then moves on to the terms screen, back to patient selection, or to the login screen.
 * The constructor fills the header labels from the shared LoginDetails and PatientDetails state.
 * Window_Loaded restores the window size, filters the device rows by role and parent company,
 * fills the button slots in row order, and re-highlights a device already stored in
 * PatientDetails.DeviceID. Clicks on a device button select, switch or clear the selection and
 * write the device ID, name and reading interval back to PatientDetails. Each navigation path
 * clears ExitApplication and saves the window size before closing, so Window_Closing skips the
 * exit prompt and only unhooks the auto-logoff event.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Interop;
using MireRa.Class;

namespace MireRa
{
    /// <summary>
    /// Interaction logic for DeviceSelection.xaml
    /// </summary>
    public partial class DeviceSelection : Window
    {

        /// <summary>
        /// Starts true and is cleared by each navigation handler just before it closes the window;
        /// Window_Closing reads it to tell a close by the user, which asks to exit the whole
        /// process, from a close caused by moving to another window.
        /// </summary>
        private bool ExitApplication = true;
        /// <summary>
        /// True while a device is selected. btnNext_Click only navigates when it is set, and
        /// btnVPODDream_Click reads it to decide whether a click selects, switches or clears.
        /// Window_Loaded sets it when the saved DeviceID matches a button.
        /// </summary>
        public bool TestSelected = false;

        // Constructor
        public DeviceSelection()
        {
            InitializeComponent();
            ShowInTaskbar = true;
            // Reset so the window starts with no selection; Window_Loaded sets it again only if a
            // saved device is found among the filled buttons.
            TestSelected = false;

            // A non-empty login name overwrites LoginDetails.CustomerName, and because
            // LoginDetails is shared, later windows see the overwritten value too.
            if (!string.IsNullOrEmpty(LoginDetails.CustomerLoginName))
            {
                //Customer name is accepted in the login screen. 
                LoginDetails.CustomerName = LoginDetails.CustomerLoginName;
            }

            CustomerName.Content = LoginDetails.CustomerName;

            CompanyName.Content = LoginDetails.CompanyName;

            // For role IDs 2, 4 and 8 the edition label is hidden. For any other role the text is
            // chosen from PatientDetails.RoleID, not LoginDetails.CurrentRoleID, so 16 there gives
            // the Office Plus text and anything else the Standard text.
            if (LoginDetails.CurrentRoleID == 2 || LoginDetails.CurrentRoleID == 4 || LoginDetails.CurrentRoleID == 8)
            {
                EditionName.Visibility = Visibility.Hidden;

            }
            else
            {
                if (PatientDetails.RoleID == 16)
                {
                    EditionName.Content = "Office Plus Edition";
                }
                else
                {
                    EditionName.Content = "Standard Edition";
                }
                
            }
            footer.Content = LoginDetails.CopyRight;

            // Hide the alert message shown when no option is selected. 
            lblError.Visibility = Visibility.Hidden;

            //display Selected Patient ID and name
            patientReadingID.Content = PatientDetails.ReadingID;
            patientName.Content = PatientDetails.Patient_Name;

            // The grid stays hidden until Window_Loaded has decided which buttons and labels are
            // visible; that method shows the grid again at the end of the fill.
            DevicesGridMain.Visibility = Visibility.Hidden;
            this.Title = LoginDetails.ApplicationTitle;
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
        }

        // Loaded Event.
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            //To init auto logoff feature
            InitializeAutoLogoffFeature();
            // Taskbar display is turned off while the load work runs and turned back on at the end
            // of this method.
            ShowInTaskbar = false;
            // Set to maximize or normal window size based on last action
            if (LoginDetails.MaximizeWindow == 1)
                WindowState = WindowState.Maximized;
            else
            {
                // The size comes from the values the previous window saved from its ActualHeight
                // and ActualWidth when it navigated here.
                this.Height = LoginDetails.WindowHeight;
                this.Width = LoginDetails.WindowWidth;
            }


            // Next free slot, counted from 1. It only advances for rows that pass every filter, so
            // the visible buttons fill slots 1, 2, 3 and so on without gaps.
            int devicecount = 1;
            List<int> deviceShowList = new List<int>();
            List<int> deviceHideList = new List<int>();
            // Filtering by device list only happens for role 16. For any other role both lists
            // stay empty, so every row is shown except those dropped by the description check
            // below.
            if (LoginDetails.CurrentRoleID == 16)
            {
                // Either restriction flag turns on an allow list; when it is non-empty, rows whose
                // DeviceID is not in it are skipped.
                if (LoginDetails.RestrictVPODDeviceUpload == 1 || LoginDetails.LinkedRestrictVPODDeviceUpload == 1)
                {
                    // Parent company 4001 gets the same allow list as the other branch plus device
                    // 22.
                    if (LoginDetails.ParentCompany == 4001)
                    {
                        deviceShowList.Add(14);
                        deviceShowList.Add(1);
                        deviceShowList.Add(2);
                        deviceShowList.Add(3);
                        deviceShowList.Add(12);
                        deviceShowList.Add(19);
                        deviceShowList.Add(22);
                    }
                    else
                    {
                        deviceShowList.Add(14);
                        deviceShowList.Add(1);
                        deviceShowList.Add(2);
                        deviceShowList.Add(3);
                        deviceShowList.Add(12);
                        deviceShowList.Add(19);
                    }
                       
                }

                // This deny list is set independently of the restriction flags. When both lists
                // are filled, a device must be in the allow list and not in the deny list to be
                // shown.
                switch (LoginDetails.ParentCompany)
                {
                    case 4002:
                        deviceHideList.Add(17);
                        break;
                    default:
                        break;
                }
            }

            //Initialize Device buttons. Display device buttons and set device. 
            UIElementCollection children;
            children = DevicesGridMain.Children;
            // Every child of the grid, buttons and labels alike, is hidden first, so only the
            // slots filled below end up visible.
            for (int i = 0; i < children.Count; i++) 
            {
                    children[i].Visibility = Visibility.Hidden;
            }

            // Rows are taken in the order the DataTable holds them, and that order decides which
            // slot each device lands in.
            foreach (DataRow dr in LoginDetails.dtDeviceDetails.Rows) 
            {
                int deviceID = Convert.ToInt32(dr["DeviceID"]);
                int protocolID = Convert.ToInt32(dr["ProtocolID"]);
                // Each "<BR> " marker in the description becomes a line break for the label. The
                // same text becomes the tooltip, which btnVPODDream_Click later stores as
                // PatientDetails.DeviceName.
                string devicedesc = Convert.ToString(dr["DeviceDescription"]).Replace("<BR> ","\n");
                string path = Convert.ToString(dr["DevicePath"]);
                // DevicePath is appended directly to "Resources" and then combined with the
                // executing directory. For example, directory C:\App and DevicePath "\a.png" give
                // C:\App\Resources\a.png, which the absolute Uri below requires.
                string pp = Path.Combine(LoginDetails.ExecutingDirectoryPath, "Resources" + path);

                // With the six-entry allow list, a row with DeviceID 5 is skipped here and does
                // not use up a slot.
                if (deviceShowList.Count != 0)
                    if (!deviceShowList.Contains(deviceID))
                    {
                        continue;
                    }

                // The deny list is checked after the allow list. With parent company 4002, device
                // 17 is dropped even when it passed the allow list.
                if (deviceHideList.Count != 0)
                    if (deviceHideList.Contains(deviceID))
                    {
                        continue;
                    }
                // ToUpper makes the description match case-insensitive; matching rows never get a
                // slot.
                if (devicedesc.ToUpper().Contains("NIGHTOWL"))
                {
                    continue;
                }
                else
                {
                    // Each branch does the same work for slot N. It loads the image into the
                    // slot's ImageBrush background and sets the label text. The device ID goes
                    // into the button Tag, which is later compared as a string with
                    // PatientDetails.DeviceID. It also sets the tooltip and makes the button and
                    // label visible. The cast assumes each image element's Background is an
                    // ImageBrush.
                    if (devicecount == 1)
                    {
                        ImageBrush img = (ImageBrush)imageDevice1.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl1.Text = devicedesc;
                        Device1.Tag = deviceID;
                        Device1.ToolTip = devicedesc;
                        Device1.Visibility = Visibility.Visible;
                        lbl1.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 2)
                    {
                        ImageBrush img = (ImageBrush)imageDevice2.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl2.Text = devicedesc;
                        Device2.Tag = deviceID;
                        Device2.ToolTip = devicedesc;
                        Device2.Visibility = Visibility.Visible;
                        lbl2.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 3)
                    {
                        ImageBrush img = (ImageBrush)imageDevice3.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl3.Text = devicedesc;
                        Device3.Tag = deviceID;
                        Device3.ToolTip = devicedesc;
                        Device3.Visibility = Visibility.Visible;
                        lbl3.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 4)
                    {
                        ImageBrush img = (ImageBrush)imageDevice4.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl4.Text = devicedesc;
                        Device4.Tag = deviceID;
                        Device4.ToolTip = devicedesc;
                        Device4.Visibility = Visibility.Visible;
                        lbl4.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 5)
                    {
                        ImageBrush img = (ImageBrush)imageDevice5.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl5.Text = devicedesc;
                        Device5.Tag = deviceID;
                        Device5.ToolTip = devicedesc;
                        Device5.Visibility = Visibility.Visible;
                        lbl5.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 6)
                    {
                        ImageBrush img = (ImageBrush)imageDevice6.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl6.Text = devicedesc;
                        Device6.Tag = deviceID;
                        Device6.ToolTip = devicedesc;
                        Device6.Visibility = Visibility.Visible;
                        lbl6.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 7)
                    {
                        ImageBrush img = (ImageBrush)imageDevice7.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl7.Text = devicedesc;
                        Device7.Tag = deviceID;
                        Device7.ToolTip = devicedesc;
                        Device7.Visibility = Visibility.Visible;
                        lbl7.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 8)
                    {
                        ImageBrush img = (ImageBrush)imageDevice8.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl8.Text = devicedesc;
                        Device8.Tag = deviceID;
                        Device8.ToolTip = devicedesc;
                        Device8.Visibility = Visibility.Visible;
                        lbl8.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 9)
                    {
                        ImageBrush img = (ImageBrush)imageDevice9.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl9.Text = devicedesc;
                        Device9.Tag = deviceID;
                        Device9.ToolTip = devicedesc;
                        Device9.Visibility = Visibility.Visible;
                        lbl9.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 10)
                    {
                        ImageBrush img = (ImageBrush)imageDevice10.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl10.Text = devicedesc;
                        Device10.Tag = deviceID;
                        Device10.ToolTip = devicedesc;
                        Device10.Visibility = Visibility.Visible;
                        lbl10.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 11)
                    {
                        ImageBrush img = (ImageBrush)imageDevice11.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl11.Text = devicedesc;
                        Device11.Tag = deviceID;
                        Device11.ToolTip = devicedesc;
                        Device11.Visibility = Visibility.Visible;
                        lbl11.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 12)
                    {
                        ImageBrush img = (ImageBrush)imageDevice12.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl12.Text = devicedesc;
                        Device12.Tag = deviceID;
                        Device12.ToolTip = devicedesc;
                        Device12.Visibility = Visibility.Visible;
                        lbl12.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 13)
                    {
                        ImageBrush img = (ImageBrush)imageDevice13.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl13.Text = devicedesc;
                        Device13.Tag = deviceID;
                        Device13.ToolTip = devicedesc;
                        Device13.Visibility = Visibility.Visible;
                        lbl13.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 14)
                    {
                        ImageBrush img = (ImageBrush)imageDevice14.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl14.Text = devicedesc;
                        Device14.Tag = deviceID;
                        Device14.ToolTip = devicedesc;
                        Device14.Visibility = Visibility.Visible;
                        lbl14.Visibility = Visibility.Visible;
                    }
                    else if (devicecount == 15)
                    {
                        ImageBrush img = (ImageBrush)imageDevice15.Background;
                        img.ImageSource = new BitmapImage(new Uri(pp, UriKind.Absolute));
                        lbl15.Text = devicedesc;
                        Device15.Tag = deviceID;
                        Device15.ToolTip = devicedesc;
                        Device15.Visibility = Visibility.Visible;
                        lbl15.Visibility = Visibility.Visible;
                    }
                    // The counter keeps rising past 15, and no branch matches then, so any row
                    // after the fifteenth passing one gets no button.
                    devicecount++;
                }
            }

            // Shown only after the fill, so the user does not see the buttons change state.
            DevicesGridMain.Visibility = Visibility.Visible;
           
            // previous time selected option was set, show the user previously selected device assigned. 

            if (PatientDetails.DeviceID != "")
            {
                //set the device button characteristics.
                UIElementCollection childrenspecific;
                // Restores an earlier choice when the user comes back to this window: the button
                // whose Tag text equals the saved DeviceID is highlighted and Next is enabled.
                childrenspecific = DevicesGridMain.Children;
                for( int i = 0; i< childrenspecific.Count; i++)
                {
                    // Only children whose runtime type is named Button are checked, which skips
                    // the labels. Buttons with a null Tag are skipped as well.
                    if (childrenspecific[i].GetType().Name == "Button")
                    {
                        if (((Button)childrenspecific[i]).Tag != null && ((Button)childrenspecific[i]).Tag.ToString() == PatientDetails.DeviceID)
                        {
                            TestSelected = true;
                            btnNext.IsEnabled = true;
                            btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                            ((Button)childrenspecific[i]).BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                            ((Button)childrenspecific[i]).Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#add8e6");
                        }
                    }
                }

            }
            else
            {
                // With no saved device, Next only gets the grey background here; its IsEnabled
                // state is left as it is.
                btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FFC1C1C1");
            }

            // To show taskbar
            ShowInTaskbar = true;
        }

        // Close window event to identify user closed using close button. 
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // For a user close, a confirmation dialog opens. A WindowResult of 1 ends the process
            // with Environment.Exit(0); any other result cancels the close. For a navigation
            // close, the handler added in InitializeAutoLogoffFeature is removed, so the static
            // AutoLogOffHelper event no longer calls into this closed window.
            if (ExitApplication)
            {
                ErrorInfoWindow ew = new ErrorInfoWindow();
                ew.Owner = this;
                ew.Message = "Are you sure you want to close the application?";
                ew.Header = "EXIT";
                ew.WindowType = 1;
                ew.ShowDialog();

                if (ew.WindowResult == 1)
                    Environment.Exit(0);
                else
                    e.Cancel = true;
            }
            else
            {
                //To Clean up and UnRegister helper methods when children window is opened due to navigation. 
                AutoLogOffHelper.ForceAutoLogOffEvent -= AutoLogOffEvent;
            }
           

        }
        // Previous Button, start button and close events
        private void btnPrev_Click(object sender, RoutedEventArgs e)
        {

            // Must be cleared before Close so Window_Closing unhooks the auto-logoff event instead
            // of showing the exit prompt.
            ExitApplication = false;

            // Saves either the maximized flag or the current size, and the next window's Loaded
            // handler reads these values back.
            if (WindowState == WindowState.Maximized)
                LoginDetails.MaximizeWindow = 1;
            else
            {
                LoginDetails.MaximizeWindow = 0;
                LoginDetails.WindowHeight = this.ActualHeight;
                LoginDetails.WindowWidth = this.ActualWidth;
            }
            PatientSelection pt = new PatientSelection();
            // The owner is the shared parent screen rather than this window, because this window
            // is closed straight after.
            pt.Owner = ParentWindow.ParentScreen;
            pt.Show();
            // Hidden before closing; the closing handler takes the navigation branch because
            // ExitApplication is already false.
            this.Visibility = Visibility.Hidden;
            this.Close();
        }

        private void btnNext_Click(object sender, RoutedEventArgs e)
        {
            // Without a selection, no navigation happens and only the alert label is shown.
            if (TestSelected == true)
            {

                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }

                //For NCS-01 allow re-enter-initials action. 
                PatientDetails.DeviceSerialNumber = "";
                // Both the serial number and the initials are cleared whenever the user moves
                // forward, including when they come back and press Next again.
                PatientDetails.Initials = "";


                // Cleared just before the close, as in the other navigation handlers.
                ExitApplication = false;

                TermsAndConditions ts = new TermsAndConditions();
                ts.Owner = ParentWindow.ParentScreen;
                ts.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
            else
            {
                lblError.Visibility = Visibility.Visible;
            }

        }

        // If Image Device is clicked, then change the border and color, to show user it is slected. 
        private void btnVPODDream_Click(object sender, RoutedEventArgs e)
        {
            // All highlights are cleared first, and then only a resulting selection is
            // re-highlighted. If nothing was selected, the click selects this device. If this
            // device was already selected, the click clears it. If another device was selected,
            // the selection moves to this one.
            RemoveAllButonsSelected();
            Button btn = (Button)sender;
            if (TestSelected == true)
            {
                //If same device is already selected, toggle the selection to remove. 
                if (btn.Tag.ToString() == PatientDetails.DeviceID)
                {
                    // Deselecting clears the stored ID and name. Next only turns grey;
                    // TestSelected being false is what makes btnNext_Click show the alert instead
                    // of navigating.
                    PatientDetails.DeviceID = "";
                    PatientDetails.DeviceName = "";
                    TestSelected = false;
                    btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FFC1C1C1");

                }
                else  // If it is different between previously selected (implicit information). Then change the selection to this selected device. 
                {
                    // DeviceID must be set before GetTimeBtwReadings runs, because that method
                    // reads PatientDetails.DeviceID rather than the button.
                    PatientDetails.DeviceID = btn.Tag.ToString();
                    PatientDetails.DeviceName = btn.ToolTip.ToString();
                    PatientDetails.TimeBtwEachReadingSeconds = GetTimeBtwReadings();
                    lblError.Visibility = Visibility.Hidden;
                    btnNext.IsEnabled = true;
                    btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                    btn.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                    btn.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#add8e6");
                }
            }
            else // If it is first time , then set the selected device info. 
            {
                // First selection: stores the same three values as a switch does and also sets
                // TestSelected.
                PatientDetails.DeviceID = btn.Tag.ToString();
                PatientDetails.DeviceName = btn.ToolTip.ToString();
                PatientDetails.TimeBtwEachReadingSeconds = GetTimeBtwReadings();
                TestSelected = true;
                lblError.Visibility = Visibility.Hidden;
                btnNext.IsEnabled = true;
                btnNext.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                btn.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF626DA5");
                btn.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#add8e6");
            }

        }

        //To reset all the device selection characteristcs. 
        private void RemoveAllButonsSelected()
        {
            // Resets all fifteen buttons, visible or not, to the unselected black border and white
            // background.
            Device1.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device1.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device2.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device2.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device3.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device3.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device4.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device4.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device5.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device5.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device6.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device6.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device7.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device7.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device8.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device8.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device9.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device9.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device10.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device10.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device11.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device11.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device12.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device12.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device13.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device13.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device14.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device14.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");
            Device15.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#000000");
            Device15.Background = (SolidColorBrush)new BrushConverter().ConvertFrom("#ffffff");

        }

        private void btnLogOut_Click(object sender, RoutedEventArgs e)
        {
            // Confirmation dialog; only a WindowResult of 1 logs out, and any other result leaves
            // this window open and unchanged.
            ErrorInfoWindow cw = new ErrorInfoWindow();
            cw.Owner = this;
            cw.Message = "Are you sure you want to Logout?";
            cw.Header = "Logout";
            cw.WindowType = 1;
            cw.ShowDialog();

            if (cw.WindowResult == 1)
            {
                // Cleared so the close below skips the exit prompt and unhooks the auto-logoff
                // event.
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }
                // Returns to the login window, owned by the parent screen, after saving the window
                // size like the other navigation paths.
                Login lw = new Login();
                lw.Owner = ParentWindow.ParentScreen;
                lw.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }
        }

        /// <summary>
        /// Gives the interval between readings, in seconds, for the device stored in
        /// PatientDetails.DeviceID, comparing it as text. IDs 1, 2, 3, 14 and 20 give 4, ID 17
        /// gives 6, and any other value, an empty one included, gives 1. For example, DeviceID "17"
        /// returns 6.
        /// </summary>
        private int GetTimeBtwReadings()
        {
            int timegap = 1;
            if (PatientDetails.DeviceID == (1).ToString() || PatientDetails.DeviceID == (2).ToString() || PatientDetails.DeviceID == (3).ToString() || PatientDetails.DeviceID == (14).ToString() || PatientDetails.DeviceID == (20).ToString())
            {
                timegap = 4;
            }
            else if (PatientDetails.DeviceID == (17).ToString())
            {
                timegap = 6;
            }
            else
            {
                timegap = 1;
            }
            return timegap;
        }

        //Initialize auto logoff feauture
        private void InitializeAutoLogoffFeature()
        {
            // Called from Window_Loaded, when the window handle already exists. The hook sends
            // this window's messages to Common.CallBackMethod. The helper then gets the session
            // time as its logoff time, and the event handler is subscribed before the timer
            // starts.
            HwndSource source = HwndSource.FromHwnd(new WindowInteropHelper(this).Handle);
            source.AddHook(new HwndSourceHook(Common.CallBackMethod));

            //Set the logoff time
            AutoLogOffHelper.LogOffTime = LoginDetails.SessionTime;
            // This subscription is removed in Window_Closing on a navigation close. A user close
            // ends the process instead.
            AutoLogOffHelper.ForceAutoLogOffEvent += AutoLogOffEvent;
            //Start Timer for monitoring
            AutoLogOffHelper.StartAutoLogoffOption();
        }
        /// <summary>
        /// Force auto logoff event
        /// </summary>
        private void AutoLogOffEvent()
        {
            // A modal warning is shown. Its owner is set to this window unless the application's
            // main window is itself the warning window. A WindowResult of 0 returns to a new login
            // window after the same size save and ExitApplication reset as the other navigation
            // paths. Unlike the logout button, this path gives the login window no owner. Any
            // other result keeps this window open.
            LogOffWarning lo = new LogOffWarning();
            if (App.Current.MainWindow.ToString() != "MireRa.LogOffWarning")
                lo.Owner = this;
            lo.ShowDialog();
            if (lo.WindowResult == 0)
            {
                ExitApplication = false;
                if (WindowState == WindowState.Maximized)
                    LoginDetails.MaximizeWindow = 1;
                else
                {
                    LoginDetails.MaximizeWindow = 0;
                    LoginDetails.WindowHeight = this.ActualHeight;
                    LoginDetails.WindowWidth = this.ActualWidth;
                }

                // The new login window is shown before this one is hidden and closed; the close
                // then takes the navigation branch and unhooks this handler.
                Login lw = new Login();
                lw.Show();
                this.Visibility = Visibility.Hidden;
                this.Close();
            }

        }
    }
}
