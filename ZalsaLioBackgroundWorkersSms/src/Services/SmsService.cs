/*
 * Runs one pass over the unsent SMS queue. It reads the unsent records, sends each through the
 * 46elks client, and records the provider's reply for each send that succeeded. A record with a
 * reply URL goes out as a two-way conversation and one without as a plain message. Only records
 * typed OneWay are sent at all. Sends run one after another, each awaited before the next starts.
 */
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.Sms.Adapters;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Client;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Services;
using ZalsaLio.Core.Infrastructure.SentSms;
using ZalsaLio.Core.Infrastructure.UnsentSms;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.BackgroundWorkers.Sms.Services
{
    public class SmsService : ISmsService
    {
        private readonly ISentSmsRepository _sentSmsRepository;
        private readonly IUnsentSmsRepository _unsentSmsRepository;
        private readonly ISmsClient46elks _smsClient;

        public SmsService(
            ISentSmsRepository sentSmsRepository, 
            IUnsentSmsRepository unsentSmsRepository, 
            ISmsClient46elks smsClient46elks)
        {
            _sentSmsRepository = sentSmsRepository;
            _unsentSmsRepository = unsentSmsRepository;
            _smsClient = smsClient46elks;
        }

        public async Task SendSmsAsync()
        {
            var smsMessages = _unsentSmsRepository.GetUnsentSmsMessages();

            foreach (var sms in smsMessages)
            {
                ISendSmsDtoResult executedSms = null;

                if (sms.Type == SmsType.OneWay && string.IsNullOrEmpty(sms.ReplyUrl))
                {
                    executedSms = await _smsClient.SendSmsOneWay(new SendSmsOneWayDtoAdapter(sms));
                }

                // A OneWay record with a reply URL is sent two-way. A record of any other type
                // matches neither branch, so its result stays null.
                if (sms.Type == SmsType.OneWay && !string.IsNullOrEmpty(sms.ReplyUrl))
                {
                    executedSms = await _smsClient.SendSmsTwoWay(new SendSmsTwoWayDtoAdapter(sms));
                }
                
                // Null means the client failed or no branch ran, and UpdateExecuted is skipped for
                // that record.
                if (executedSms != null)
                {
                    _sentSmsRepository.UpdateExecuted(new SentSmsDtoAdapter(sms, executedSms));
                }
            }
        }
    }
}
