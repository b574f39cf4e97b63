/*
 * Chooses and creates a sync job for a given resource type.
 */
namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface ISyncStrategy
    {
        ISync Create(ResourceType resourceType);
    }
}
