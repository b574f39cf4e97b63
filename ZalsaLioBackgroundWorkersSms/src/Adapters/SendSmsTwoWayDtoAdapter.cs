/*
 * Turns a stored unsent SMS record into the two-way send request the client posts, copying
 * recipient, text and reply URL.
 */
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.UnsentSms;

namespace ZalsaLio.BackgroundWorkers.Sms.Adapters
{
    public class SendSmsTwoWayDtoAdapter : ISendSmsTwoWayDto
    {
        private readonly IUnsentSmsDtoResult _unsentSmsDtoResult;

        public SendSmsTwoWayDtoAdapter(IUnsentSmsDtoResult unsentSmsDtoResult)
        {
            _unsentSmsDtoResult = unsentSmsDtoResult;
        }
        
        public string To => _unsentSmsDtoResult.To;
        public string Message => _unsentSmsDtoResult.Message;
        /// <summary>
        /// The record's numeric Id becomes the token text, e.g. Id 57 gives "57", so the posted
        /// token carries the record's Id.
        /// </summary>
        public string Token => _unsentSmsDtoResult.Id.ToString();
        public string ReplyUrl => _unsentSmsDtoResult.ReplyUrl;
    }
}
