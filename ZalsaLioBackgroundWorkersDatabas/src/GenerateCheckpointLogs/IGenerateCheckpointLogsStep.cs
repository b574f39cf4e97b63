/*
 * Extends IDatabaseMaintenanceStep without members, so it only marks the step's type.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GenerateCheckpointLogs
{
    public interface IGenerateCheckpointLogsStep : IDatabaseMaintenanceStep
    {
    }
}
