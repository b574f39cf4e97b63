/*
 * Pairs a stored unsent SMS with the API's send result to form the record that SmsService passes
 * to the sent-SMS repository after a successful send.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.SentSms;
using ZalsaLio.Core.Infrastructure.UnsentSms;

namespace ZalsaLio.BackgroundWorkers.Sms.Adapters
{
    public class SentSmsDtoAdapter : ISentSmsDto
    {
        private readonly IUnsentSmsDtoResult _unsentSmsDtoResult;
        private readonly ISendSmsDtoResult _sendSmsDtoResult;

        public SentSmsDtoAdapter(IUnsentSmsDtoResult unsentSmsDtoResult, ISendSmsDtoResult sendSmsDtoResult)
        {
            _unsentSmsDtoResult = unsentSmsDtoResult;
            _sendSmsDtoResult = sendSmsDtoResult;
        }
            
        public int Id => _unsentSmsDtoResult.Id;
        /// <summary>
        /// Re-serialized on each read, so the whole provider reply is stored as JSON text.
        /// </summary>
        public string Response => JsonConvert.SerializeObject(_sendSmsDtoResult);
        /// <summary>
        /// Evaluated on each read, so it gives the local time at which it is read, not the time the
        /// provider answered.
        /// </summary>
        public DateTime Executed => DateTime.Now;
    }
}
