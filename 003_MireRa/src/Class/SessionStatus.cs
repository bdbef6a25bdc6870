/*
 * Session states coded 2250 to 2253, in the same order as TestStatus.
 */
namespace MireRa.Class
{
    public enum SessionStatus { New = 2250, Valid = 2251, Invalid = 2252, NotApplicable = 2253 }
}
