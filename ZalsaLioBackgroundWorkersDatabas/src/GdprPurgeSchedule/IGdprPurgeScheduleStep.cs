/*
 * Extends IDatabaseMaintenanceStep without members, so it only marks the step's type.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GdprPurgeSchedule
{
    public interface IGdprPurgeScheduleStep : IDatabaseMaintenanceStep
    {
    }
}
