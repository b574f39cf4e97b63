/*
 * Input for a status update; the repository builds the request body from its Status, Message,
 * MinutesTaken and WorkorderId.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public interface IUpdateServiceRequestStatusDto
    {
        string? ExternalReference { get; }
        string Status { get; }
        string Message { get; }
        int? MinutesTaken { get; }
        string WorkorderId { get; }
    }
}
