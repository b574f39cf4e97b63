/*
 * Contracts for the maintenance service, which runs on demand or when due, and for claiming a
 * start time.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance;

public interface IDatabaseMaintenanceService
{
    Task<DatabaseMaintenanceResult> RunIfDue();

    Task<DatabaseMaintenanceResult> Run();
}

public interface ILastRunRepository
{
    Task<bool> TryClaim(System.DateTime start);
}
