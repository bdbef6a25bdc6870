namespace MireRa.Class
{
    /// <summary>
    /// The answer of GET /api/app/ReleaseFromHold.
    /// </summary>
    public class ReleaseOrderFromHoldRoot
    {
        public PlaceOrderOnHoldClass releaseOrderFromHold;
    }
}
