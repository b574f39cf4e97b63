/*
 * Adds no members; gives this maintenance step its own injectable type.
 */
namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GpsUnitDeactivationDate
{
    public interface IGpsUnitDeactivationDateStep : IDatabaseMaintenanceStep
    {
    }
}
