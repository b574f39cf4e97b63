/*
 * Posts one call request to the 46elks calls endpoint as a form, using one HttpClient shared by
 * all instances, and turns the JSON reply into a result object. The constructor sets the shared
 * client's base address and Basic credentials, so an instance must be built before sending.
 * Failures inside the request are logged and reported as a null result rather than thrown.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.BackgroundWorkers.PhoneCall.Dtos;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Clients;
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;
using ZalsaLio.Core.Infrastructure.SentPhoneCall;
using ZalsaLio.Core.Infrastructure.UnsentPhoneCall;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Clients
{
    public class PhoneCallClient46elks : IPhoneCallClient46elks
    {
        private static readonly string API_BASE_ENDPOINT = ZalsaLio.Core.Types.OutsideHost.Url("https://api.46elks.com/");
        private const string API_PHONECALL_ENDPOINT_SUFFIX = "/a1/calls";
        /// <summary>
        /// Static, so every instance reuses one connection pool, and each constructor writes its
        /// settings onto it.
        /// </summary>
        private static readonly HttpClient PhoneCallClient = new HttpClient();
        private const string USERNAME = "YOUR_API_USERNAME";
        private const string PASSWORD = "YOUR_API_PASSWORD";
        #region Constructor

        public PhoneCallClient46elks()
        {
            PhoneCallClient.BaseAddress = new Uri(API_BASE_ENDPOINT);

            // Basic credentials are the base64 of the ASCII text username:password.
            PhoneCallClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{USERNAME}:{PASSWORD}")));
        }
        #endregion

        public async Task<ISendPhoneCallDtoResult> SendPhoneCallAsync(ISendPhoneCallDto call)
        {
            SendPhoneCallDtoResult sendPhoneCallDtoResult = null;

            var destination = call.To;
            // A number starting with 0 loses its first two characters and gains a plus, so 0012345
            // becomes +12345; a null To throws here, outside the try, and reaches the caller.
            if (destination.StartsWith("0"))
            {
                destination = call.To.Remove(0, 2);
                destination = "+" + destination;
            }

            try
            {
                var content = new FormUrlEncodedContent(
                new[]
                {
                    new KeyValuePair<string, string>("from", call.From),
                    new KeyValuePair<string, string>("to", destination),
                    new KeyValuePair<string, string>("voice_start", call.VoiceStart),
                    new KeyValuePair<string, string>("whenhangup", call.WhenHangup),
                    new KeyValuePair<string, string>("timeout", call.TimeOut),
                });

                var response = await PhoneCallClient.PostAsync(API_PHONECALL_ENDPOINT_SUFFIX, content);

                if (!response.IsSuccessStatusCode)
                {
                    // Caught just below, so a non-success status ends as a logged null result.
                    throw new HttpRequestException();
                }

                // Case-insensitive so lowercase keys in the reply fill the properties.
                sendPhoneCallDtoResult = JsonSerializer.Deserialize<SendPhoneCallDtoResult>(response.Content.ReadAsStringAsync().Result, new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
            }
            catch (Exception ex)
            {
                Log.Information($"An error occured in the phone call client while trying to send a phone call - Exception: {ex}");
            }

            return sendPhoneCallDtoResult;
        }
    }
}
