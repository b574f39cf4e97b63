/*
 * Combines an unsent call record with the provider's reply into the record the sent-call
 * repository stores, taking the id from the unsent record.
 */
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.SentPhoneCall;
using ZalsaLio.Core.Infrastructure.UnsentPhoneCall;
using System;
using System.Text.Json;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Adapters
{
    public class SentPhoneCallDtoAdapter : ISentPhoneCallDto
    {
        private readonly IUnsentPhoneCallDtoResult _unsentPhoneCallDtoResult;
        private readonly ISendPhoneCallDtoResult _sendPhoneCallDtoResult;

        public SentPhoneCallDtoAdapter(IUnsentPhoneCallDtoResult unsentPhoneCallDtoResult, ISendPhoneCallDtoResult sendPhoneCallDtoResult)
        {
            _unsentPhoneCallDtoResult = unsentPhoneCallDtoResult;
            _sendPhoneCallDtoResult = sendPhoneCallDtoResult;
        }

        public int Id => _unsentPhoneCallDtoResult.Id;

        /// <summary>
        /// Serialized against the interface type, so only its six properties appear in the JSON,
        /// and the serialization runs again on each read.
        /// </summary>
        public string ResponseData => JsonSerializer.Serialize(_sendPhoneCallDtoResult);

        /// <summary>
        /// Local time at the moment this is read, not when the call was placed.
        /// </summary>
        public DateTime Executed => DateTime.Now;
    }
}
