using System;

namespace MireRa.Class
{
    /// <summary>
    /// An order as PlaceOnHold and ReleaseFromHold load it and as it is posted back to them.
    /// </summary>
    public class PlaceOrderOnHoldClass
    {
        public int ReadingID;
        public int CustomerID;
        public string Comment;
        public string HoldReleaseDate;
        public string Patient_FirstName;
        public string Patient_LastName;
        public DateTime TestOrderDate;
        public int RxExpirationDuration;
    }
}
