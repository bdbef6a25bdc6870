namespace MireRa.Class
{
    /// <summary>
    /// The answer of GET /api/app/PlaceOnHold.
    /// </summary>
    public class placeOrderOnHoldRoot
    {
        public PlaceOrderOnHoldClass placeOrderOnHold;
    }
}
