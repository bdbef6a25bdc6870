/*
 * Holds one set of patient, physician and device settings in static fields, so every part of the
 * program reads and writes the same single copy. Nothing here sets or resets them: strings start
 * null, ints zero.
 */
using System;

namespace MireRa.Class
{
    static class PatientDetails
    {
        public static string ReadingID;
        public static string Patient_Name;
        public static string Patient_DOB;
        public static string Physician_Name;
        public static string DeviceID;
        public static string DeviceName;
        public static int TimeBtwEachReadingSeconds;
        public static string hdnDeviceSerialNumber;
        public static string DeviceSerialNumber;
        public static string Initials;
        public static int RoleID;
        public static int MinimumPOXSessionUploadDurationInSeconds;
        public static int MultiNightVO2;

        /// <summary>
        /// These nullable codes stay null until assigned, unlike the int fields above; each has a
        /// matching description string.
        /// </summary>
        public static Nullable<int> TestCondition;
        public static string TestConditionDesc;
        public static Nullable<int> O2FlowRate;
        public static string O2FlowRateDesc;
        public static string OtherO2FlowRate;

        /// <summary>
        /// The same five fields again for a second night, kept apart from the first-night values.
        /// </summary>
        public static Nullable<int> TestConditionSecondNight;
        public static string TestConditionSecondNightDesc;
        public static Nullable<int> O2FlowRateSecondNight;
        public static string O2FlowRateSecondNightDesc;
        public static string OtherO2FlowRateSecondNight;

    }
}
