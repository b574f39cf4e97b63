/*
 * Recipient roles numbered 0 to 2, with To as the default zero value.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum EmailLogReceiverType
    {
        To = 0,
        Cc = 1,
        Bcc = 2,
    }
}
