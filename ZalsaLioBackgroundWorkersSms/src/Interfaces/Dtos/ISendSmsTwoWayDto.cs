/*
 * A two-way send request; the client validates To and posts the rest unchanged.
 */
namespace ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos
{
    public interface ISendSmsTwoWayDto
    {
        string To { get; }
        string Message { get; }
        string Token { get; }
        string ReplyUrl { get; }
    }
}
