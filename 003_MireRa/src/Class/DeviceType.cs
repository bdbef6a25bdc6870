namespace MireRa.Class
{
    /// <summary>
    /// The device IDs whose processed lines have their own layout: 21 writes
    /// "Tag Spo2 PR RR SleepScore", 17 adds ETCO2Percent to the common six fields.
    /// </summary>
    public enum DeviceType { Covidien18 = 17, Covidien22 = 21 }
}
