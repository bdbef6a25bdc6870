namespace MireRa.Class
{
    /// <summary>
    /// Test conditions, compared with the Value column of GetPOXTestConditionFIO2LPM's first table.
    /// </summary>
    public enum TestConditionType { OvernightonRoomAir = 1, OvernightonOxygen = 2 }
}
