/*
 * Carries one pending SMS: id, sender, recipient, text, SmsType and reply URL. UnsentSmsRepository
 * never sets Token, so it stays null.
 */
using ZalsaLio.Core.Infrastructure.UnsentSms;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Infrastructure.UnsentSms
{
    public class UnsentSmsDtoResult : IUnsentSmsDtoResult
    {
        public int Id { get; set; }

        public string? From { get; set; }

        public string? To { get; set; }

        public string? Message { get; set; }

        public SmsType Type { get; set; }

        public string? Token { get; set; }

        public string? ReplyUrl { get; set; }
    }
}
