/*
 * Test states coded 2200 to 2203, distinct from the SessionStatus numbers.
 */
namespace MireRa.Class
{
    public enum TestStatus { New = 2200, Valid = 2201, Invalid = 2202, NotApplicable = 2203 }
}
