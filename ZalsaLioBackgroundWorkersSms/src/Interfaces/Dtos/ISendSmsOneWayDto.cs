/*
 * A one-way send request; the client posts every value as a form field, validating From and To
 * first.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos
{
    public interface ISendSmsOneWayDto
    {
        string From { get; }
        string To { get; }
        string Message { get; }
        string DryRun { get; }
        string WhenDelivered { get; }
        string FlashSms { get; } 
        string DontLog { get; }
    }
}
