/*
 * Runs one pass over the unsent calls: each whose scheduled time has arrived is handed to the call
 * client, and a non-null reply is recorded through the sent-call repository. Calls are sent one
 * after another, each awaited before the next.
 */
using ZalsaLio.BackgroundWorkers.PhoneCall.Adapters;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Clients;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Services;
using ZalsaLio.Core.Infrastructure.SentPhoneCall;
using ZalsaLio.Core.Infrastructure.UnsentPhoneCall;
using System;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Services
{
    public class PhoneCallService : IPhoneCallService
    {
        private readonly ISentPhoneCallRepository _sentPhoneCallRepository;
        private readonly IUnsentPhoneCallRepository _unsentPhoneCallRepository;
        private readonly IPhoneCallClient46elks _phoneCallClient;

        #region Constructor
        public PhoneCallService(ISentPhoneCallRepository sentPhoneCallRepository, IUnsentPhoneCallRepository unsentPhoneCallRepository, IPhoneCallClient46elks phoneCallClient46Elks)
        {
            _sentPhoneCallRepository = sentPhoneCallRepository;
            _unsentPhoneCallRepository = unsentPhoneCallRepository;
            _phoneCallClient = phoneCallClient46Elks;
        }
        #endregion

        public async Task SendPhoneCallAsync()
        {
            var unsentPhoneCalls = _unsentPhoneCallRepository.GetUnsentPhoneCalls();
            foreach (var phoneCall in unsentPhoneCalls)
            {
                // Calls scheduled for the future, compared in local time, are left for a later
                // pass.
                if(phoneCall.ExecuteAfter > DateTime.Now)
                {
                    continue;
                }

                var response = await _phoneCallClient.SendPhoneCallAsync(new SendPhoneCallDtoAdapter(phoneCall));
                // A null reply means the client failed; no update is made for that call and the
                // loop moves on.
                if(response != null)
                {
                    // An exception here ends the pass; remaining calls wait for the next one.
                    _sentPhoneCallRepository.UpdateExecuted(new SentPhoneCallDtoAdapter(phoneCall, response));
                }
            }
        }
    }
}
