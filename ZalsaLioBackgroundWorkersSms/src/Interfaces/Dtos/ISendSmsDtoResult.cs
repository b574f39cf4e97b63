/*
 * A send result as SmsService and SentSmsDtoAdapter see it. Every member is settable, so the JSON
 * reply can be read into the implementing class and written out whole.
 */
namespace ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos
{
    public interface ISendSmsDtoResult
    {
        string Id { get; set; }
        string From { get; set; }
        string To { get; set; }
        string Message { get; set; }
        string Status { get; set; }
        string Created { get; set; }
        string Direction { get; set; }
        int Parts { get; set; }
        int Cost { get; set; }
        string[] Items { get; set; }
        string Expires { get; set; }
        string ReplyUrl { get; set; }
        string Token { get; set; }
    }
}
