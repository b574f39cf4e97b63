/*
 * Turns a stored unsent SMS record into the one-way send request that the SMS client posts.
 * Sender, recipient and text come from the record, and every other form field is fixed.
 */
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.UnsentSms;

namespace ZalsaLio.BackgroundWorkers.Sms.Adapters
{
    public class SendSmsOneWayDtoAdapter : ISendSmsOneWayDto
    {
        private readonly IUnsentSmsDtoResult _unsentSmsDtoResult;

        public SendSmsOneWayDtoAdapter(IUnsentSmsDtoResult unsentSmsDtoResult)
        {
            _unsentSmsDtoResult = unsentSmsDtoResult;
        }
        
        public string From => _unsentSmsDtoResult.From;
        public string To => _unsentSmsDtoResult.To;
        public string Message => _unsentSmsDtoResult.Message;
        /// <summary>
        /// These four values are the same for every message and are posted as form fields
        /// unchanged, including the empty ones.
        /// </summary>
        public string DryRun => "no";
        public string WhenDelivered => "";
        public string FlashSms => "";
        public string DontLog => "";
    }
}
