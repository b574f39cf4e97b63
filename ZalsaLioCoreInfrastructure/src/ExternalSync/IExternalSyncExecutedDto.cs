/*
 * Carries only the id of an external sync to mark as executed.
 */
namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncExecutedDto
    {
        int Id { get; }
    }
}
