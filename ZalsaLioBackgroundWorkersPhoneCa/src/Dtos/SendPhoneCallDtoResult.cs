/*
 * Mutable result filled by case-insensitive JSON deserialization of the provider's reply to a call
 * request; all six values stay as strings.
 */
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Dtos
{
    public class SendPhoneCallDtoResult : ISendPhoneCallDtoResult
    {
        public string Id { get; set; }
        public string Created { get; set; }
        public string State { get; set; }
        public string From { get; set; }
        public string To { get; set; }
        public string Direction { get; set; }
    }
}
