/*
 * Presents an unsent phone call record as the request the phone call client posts, reading the
 * recipient and callback URL from the record on each access.
 */
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.UnsentPhoneCall;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Adapters
{
    public class SendPhoneCallDtoAdapter : ISendPhoneCallDto
    {
        private readonly IUnsentPhoneCallDtoResult _unsentPhoneCallDtoResult;

        public SendPhoneCallDtoAdapter(IUnsentPhoneCallDtoResult unsentPhoneCallDtoResult)
        {
            _unsentPhoneCallDtoResult = unsentPhoneCallDtoResult;
        }

        public string From => "+46700000000";

        public string To => _unsentPhoneCallDtoResult.To;

        /// <summary>
        /// VoiceStart and WhenHangup both return the same callback URL.
        /// </summary>
        public string VoiceStart => _unsentPhoneCallDtoResult.CallbackUrl;

        public string WhenHangup => _unsentPhoneCallDtoResult.CallbackUrl;

        public string TimeOut => "60";
    }
}
