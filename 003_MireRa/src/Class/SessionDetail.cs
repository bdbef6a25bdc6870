using System.Collections.Generic;

namespace MireRa.Class
{
    /// <summary>
    /// The body of POST /api/app/SaveSession; the member names are the JSON keys.
    /// </summary>
    public class SessionDetail
    {
        public List<Session> Details;
        public List<string> Info;
        public string ReadingID;
        public string CustomerID;
        public string DeviceSerialNumber;
        public string Initials;
        public string DeviceID;
        public string HardwareSerialNumber;
        public string ApplicationVersion;
    }
}
