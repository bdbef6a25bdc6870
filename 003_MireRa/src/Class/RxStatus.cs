/*
 * Rx status codes numbered consecutively from 1600 to 1604.
 */
namespace MireRa.Class
{
    public enum RxStatus { NotReceived = 1600, ReceivedValid = 1601, ReceivedInvalid = 1602, NotApplicable = 1603, NeedsValidation = 1604 }
}
