using System;
using System.Collections.Generic;
using System.Data;

namespace MireRa.Class
{
    /// <summary>
    /// Process-wide state of the signed-in user and the application, set at startup and at login
    /// and read by every screen. Strings and dtDeviceDetails start null, numbers 0.
    /// </summary>
    static class LoginDetails
    {
        public static string APIBaseURL;
        public static string SetupFileURL;
        public static string ApplicationTitle;
        public static string CopyRight;
        public static Version APPVersion;
        public static Version LatestVersion;
        public static List<string> ReleaseNotes;
        public static bool ForceUpdate;
        public static bool RecommendUpdate;
        public static bool IsAdministratorUser;
        public static string ExecutingDirectoryPath;

        /// <summary>
        /// Minutes without input before the auto-logoff warning, and the warning's countdown in
        /// seconds.
        /// </summary>
        public static int SessionTime;
        public static int Counter;

        public static string Login;
        public static string CustomerID;
        public static string LinkedCustomerID;
        public static string CurrentCustomerID;
        public static string CustomerLoginID;
        public static string CustomerLoginName;
        public static string CustomerName;
        public static string CompanyName;
        public static int RoleID;
        public static int LinkedRoleID;
        public static int CurrentRoleID;
        public static int AvailableBranch;
        public static int ParentCompany;
        public static int LinkedParentCompany;
        public static int RestrictVPODDeviceUpload;
        public static int LinkedRestrictVPODDeviceUpload;
        public static bool IsLinkedMemberShipExpired;

        /// <summary>
        /// The size each screen takes over from the one before: 1 when maximized, else the last
        /// normal height and width.
        /// </summary>
        public static int MaximizeWindow;
        public static double WindowHeight;
        public static double WindowWidth;

        public static List<comboBoxSource> chooseBranchList;
        public static DataTable dtDeviceDetails;
    }
}
