namespace MireRa.Class
{
    /// <summary>
    /// One record of a session as posted to SaveSession; the member names are the JSON keys.
    /// </summary>
    public class Session
    {
        public string SessionID;
        public string DetailSequence;
        public string SPO2;
        public string HeartBeat;
        public string RR;
        public string SS;
        public string Temperature;
        public string ETCO2;
        public string ETCO2Percent;
    }
}
