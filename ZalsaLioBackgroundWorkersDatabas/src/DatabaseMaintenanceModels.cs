using System;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance;

// Second copy of DatabaseMaintenanceResult: DatabaseMaintenanceService.cs holds the one the service builds, so this one stays out of the build.
#if false
/// <summary>
/// One row of a maintenance result: (Step, Status, Message).
/// </summary>
public class DatabaseMaintenanceResult
{
    public const string ColumnStep = "Step";
    public const string ColumnStatus = "Status";
    public const string ColumnMessage = "Message";

    public string Step { get; set; }
    /// <summary>
    /// A result counts as Ok until a step sets another status.
    /// </summary>
    public StepStatus Status { get; set; } = StepStatus.Ok;
    public string Message { get; set; }

    /// <summary>
    /// Gives, for example, "ChatbotPurge [Warning] text".
    /// </summary>
    public override string ToString() => $"{Step} [{Status}] {Message}";
}
#endif

public enum StepStatus
{
    Ok,
    Warning,
    Error,
}

/// <summary>
/// One step of the database maintenance.
/// </summary>
public interface IDatabaseMaintenanceStep
{
    string Name { get; }
    Task Run(MaintenanceLog log);
}

public interface IMaintenanceClock
{
    /// <summary>
    /// Steps read it once per run to derive every cut-off.
    /// </summary>
    DateTime Now { get; }
}
