/*
 * Delivery states numbered 0 to 3, with Waiting as the default zero value.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum EmailLogStatus
    {
        Waiting = 0,
        Failed = 1,
        Sent = 2,
        Read = 3,
    }
}
