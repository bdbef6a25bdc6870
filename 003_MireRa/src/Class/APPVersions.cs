using System.Collections.Generic;

namespace MireRa.Class
{
    /// <summary>
    /// The answer of GET /api/app/CheckVersion.
    /// </summary>
    public class APPVersions
    {
        public string MinVersion;
        public string CurrrentVersion;
        public List<string> ReleaseNotes;
    }
}
