/*
 * Pairs an external sync id with its error text.
 */
namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncErrorDto
    {
        int Id { get; }
        string Error { get; }
    }
}
