namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// The zero default is Ongoing. New is 6 and Undefined is 99, so the numbers do not follow a
/// sequence of steps.
/// </summary>
public enum WorkorderStatus
{
	Ongoing = 0,
	OnHold = 1,
	Completed = 2,
	Billing = 3,
	Invoiced = 4,
	Canceled = 5,
	New = 6,
	Undefined = 99,
	// Other names callers use. Values 7 and up are new: no caller, SQL or column names one.
	Planned = Ongoing, // ZalsaLioEntityFramework stamps time_status0, the column ZalsaLioExternalSyncMelroro reads as the first Ongoing time
	Created = Ongoing, // ZalsaLioExternalSyncIAuditor exports 0 and 1 (as in progress) besides 2 and 5; ZalsaLioExternalSyncHantverksdat takes it as not yet invoiced
	NonStarted = Planned,
	AwaitingPlanning = Planned,
	ChangePending = Planned,
	InProgress = Ongoing,
	Paused = OnHold,
	Started = OnHold, // ZalsaLioEntityFramework stamps time_status1 for it
	GoingOn = OnHold, // ZalsaLioExternalSyncMelroro sends the pause command for it
	Finished = Completed,
	HasBeenCompleted = Completed,
	ConfirmedCompleted = Completed,
	InvoiceReady = Billing,
	ReadyForInvoice = Billing,
	PartiallyInvoiced = Billing,
	Locked = Invoiced,
	Cancelled = Canceled,
	Closed = Canceled, // VB closes the project on status 4 and 5
	AdministrativeHandling = Canceled,
	MakulateAsCreated = Canceled,
	Registered = New,
	Unplanned = New,
	Removed = Undefined,
	Deleted = Undefined,
	Report1 = 7,
	Revementing = 8,
	PendingComplete = 9,
	DefinitiveConfirmedCompleted = 10,
	Hidden = 11,
	Signoff = 12
}
