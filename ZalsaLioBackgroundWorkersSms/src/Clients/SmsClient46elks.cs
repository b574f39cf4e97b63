/*
 * Posts SMS messages to the 46elks HTTP API as form-encoded requests over one shared HttpClient
 * that carries Basic authentication. SendSmsOneWay posts to the message endpoint and SendSmsTwoWay
 * to the conversations endpoint. Both pass the recipient through ValidateNumber, and the one-way
 * path also passes the sender through ValidateSender. Each send deserializes the JSON reply into
 * SendSmsDtoResult. On any exception it logs the error and returns null instead of throwing, and
 * SmsService reads that null as "not sent".
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ZalsaLio.BackgroundWorkers.Sms.Dtos;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Client;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;
using Serilog;

namespace ZalsaLio.BackgroundWorkers.Sms.Clients
{
    /*
        One way SMS
        https://46elks.se/docs/send-sms

        Two Way SMS
        https://46elks.se/docs/two-way-sms
    */
    
    public class SmsClient46elks : ISmsClient46elks
    {
        private static readonly string API_BASE_ENDPOINT = ZalsaLio.Core.Types.OutsideHost.Url("https://api.46elks.com/");
        private const string API_SMS_ONEWAY_ENDPOINTSUFFIX = "/a1/sms";
        private const string API_SMS_TWOWAY_ENDPOINTSUFFIX = "/a1/conversations";

        private const string Username = "YOUR_API_USERNAME";
        private const string Password = "YOUR_API_PASSWORD";
        
        /// <summary>
        /// Static, so every instance shares this one client and its connections.
        /// </summary>
        private static readonly HttpClient SmsClient = new HttpClient();

        public SmsClient46elks()
        {
            // Each constructor call sets the base address and credentials on the shared static
            // client, so all instances use the same ones.
            SmsClient.BaseAddress = new Uri(API_BASE_ENDPOINT);
            SmsClient.DefaultRequestHeaders.Authorization =
                new AuthenticationHeaderValue("Basic",
                    Convert.ToBase64String(Encoding.ASCII.GetBytes($"{Username}:{Password}")));
        }

        public async Task<ISendSmsDtoResult> SendSmsOneWay(ISendSmsOneWayDto sms)
        {
            SendSmsDtoResult sendSmsDtoResult = null;
            
            try
            {
                var content = new FormUrlEncodedContent(new[]
                {
                    new KeyValuePair<string, string>("from", ValidateSender(sms.From)),
                    new KeyValuePair<string, string>("to", ValidateNumber(sms.To)),
                    new KeyValuePair<string, string>("message", sms.Message),
                    new KeyValuePair<string, string>("dryrun", sms.DryRun),
                    new KeyValuePair<string, string>("whendelivered", sms.WhenDelivered),
                    new KeyValuePair<string, string>("flashsms", sms.FlashSms),
                    new KeyValuePair<string, string>("dontlog", sms.DontLog)
                });
            
                // The suffix is resolved against the base address set in the constructor.
                var response = await SmsClient.PostAsync(API_SMS_ONEWAY_ENDPOINTSUFFIX, content);
                // A non-success status is turned into an exception so it takes the same
                // log-and-return-null path as a network or parse failure.
                if (!response.IsSuccessStatusCode)
                {
                    throw new HttpRequestException();
                }

                // PostAsync buffers the body by default, so .Result here waits on content that is
                // already in memory.
                sendSmsDtoResult = JsonConvert.DeserializeObject<SendSmsDtoResult>(response.Content.ReadAsStringAsync().Result);
            }
            catch (Exception e)
            {
                Log.Error(e, $"An error occurred in the sms client while trying to send a one way sms");
            }

            // Still null if any step above threw.
            return sendSmsDtoResult;
        }

        public async Task<ISendSmsDtoResult> SendSmsTwoWay(ISendSmsTwoWayDto sms)
        {
            SendSmsDtoResult sendSmsDtoResult = null;
            
            try
            {
                var content = new FormUrlEncodedContent(new[]
                {
                    new KeyValuePair<string, string>("to", ValidateNumber(sms.To)),
                    new KeyValuePair<string, string>("message", sms.Message),
                    new KeyValuePair<string, string>("token", sms.Token),
                    new KeyValuePair<string, string>("reply_url", sms.ReplyUrl),
                });
            
                var response = await SmsClient.PostAsync(API_SMS_TWOWAY_ENDPOINTSUFFIX, content);
                // Unlike the one-way path, this throws with the status code in its message; the
                // catch below still turns it into a null result.
                response.EnsureSuccessStatusCode();

                sendSmsDtoResult = JsonConvert.DeserializeObject<SendSmsDtoResult>(response.Content.ReadAsStringAsync().Result);
            }
            catch (Exception e)
            {
                Log.Error(e, $"An error occurred in the sms client while trying to send a two way sms");
            }
            return sendSmsDtoResult;
        }
        

        /// <summary>
        /// Makes sure destination number is always valid
        /// (format +###Number)
        /// </summary>
        /// <param name="number">Recipient Phone Number</param>
        /// <returns>Validated recipient phone number</returns>
        private static string ValidateNumber(string number)
        {
            // Example: " +46(0)701234567" and "0046701234567" become "+46701234567", and "0701234567" becomes
            // "701234567". Spaces or dashes inside the number fail the digit check. Null throws
            // and is caught by the calling send method.
            number = number.Trim();
            // Checked before the replacements strip the prefix, because it decides whether "+" is
            // put back at the end.
            var international = number.StartsWith("+") || number.StartsWith("00");
            number = number.Replace("+", "");
            number = number.Replace("(0)", "");
            // Removes the leading zeros of both a "00" prefix and a national trunk 0. An input of
            // only zeros becomes empty and fails the check below.
            number = number.TrimStart(new []{'0'});

            if (!Regex.IsMatch(number, @"^\d+$"))
            {
                // This text is returned and posted as the recipient; no exception is raised here.
                return "Invalid phone number";
            }

            return international ? "+" + number : number;
        }

        /// <summary>
        /// Make sure sender name is always valid
        /// </summary>
        /// <param name="sender">Personalize message with Senders name</param>
        /// <returns>Validated senders name</returns>
        private static string ValidateSender(string sender)
        {
            // A null sender throws here, and the calling send method catches it.
            sender = sender.Trim();
            
            // Only ASCII letters and digits pass. "Shop1" is kept, while "My Shop" or an empty
            // string returns the text below, which is then posted as the sender.
            if (!Regex.IsMatch(sender, @"^[a-zA-Z0-9]+$"))
            {
                return "Invalid name (from)";
            }

            return sender;
        }
    }
}
