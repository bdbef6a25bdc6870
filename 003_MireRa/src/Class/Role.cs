/*
 * Staff shares 4 with SiteMaster and OxiWiseAdmin shares 8 with MedPro, so each pair compares
 * equal.
 */
namespace MireRa.Class
{
    public enum Role { DME=1, Admin=2, SiteMaster=4, AdvancedDME=6, MedPro=8, HSTAdmin=9, InterpPhysician=10, Pharmacy=12, RespiratoryTherapist=14, OfficePlus=16, TechnicianAuditor=17, Prescriber = 18, Staff = 4, OxiWiseAdmin = 8, Patient = 3 };
    
}
