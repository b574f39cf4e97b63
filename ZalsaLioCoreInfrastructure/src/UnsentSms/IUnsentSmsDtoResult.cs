/*
 * A queued SMS with id, sender, recipient, text, SmsType and reply URL, as GetUnsentSmsMessages
 * returns.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.UnsentSms;

public interface IUnsentSmsDtoResult
{
    int Id { get; }
    string From { get; }
    string To { get; }
    string Message { get; }
    SmsType Type { get; }
    string ReplyUrl { get; }
}
