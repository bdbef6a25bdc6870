namespace MireRa.Class
{
    /// <summary>
    /// Role IDs as the API gives them, compared through Convert.ToInt32.
    /// </summary>
    public enum RoleType { OxymapTechnician = 2, Technologist = 4, SalesPortalAuthorizedDeviceSeller = 8, OfficePlus = 16 }
}
