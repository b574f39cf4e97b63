/*
 * Adds no members; gives the index-rebuild step its own injectable type.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.RebuildIndexes
{
    public interface IRebuildIndexesStep : IDatabaseMaintenanceStep
    {
    }
}
