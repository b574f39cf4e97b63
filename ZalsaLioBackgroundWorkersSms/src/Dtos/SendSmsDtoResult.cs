/*
 * Receives the JSON reply of a send. Json.NET fills these settable properties by name and leaves
 * any field missing from the reply at null or zero. SentSmsDtoAdapter later serializes it back to
 * JSON.
 */
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;

namespace ZalsaLio.BackgroundWorkers.Sms.Dtos
{
    public class SendSmsDtoResult : ISendSmsDtoResult
    {
        public string Id { get; set; }
        public string From { get; set; }
        public string To { get; set; }
        public string Message { get; set; }
        public string Status { get; set; }
        public string Created { get; set; }
        public string Direction { get; set; }
        public int Parts { get; set; }
        public int Cost { get; set; }
        public string[] Items { get; set; }
        public string Expires { get; set; }
        public string ReplyUrl { get; set; }
        public string Token { get; set; }
    }
}
