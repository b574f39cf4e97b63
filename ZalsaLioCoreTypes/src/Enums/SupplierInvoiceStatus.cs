namespace ZalsaLio.Core.Types.Enums;

/// <summary>
/// Locked = 0 is the value an unset invoice status holds.
/// </summary>
public enum SupplierInvoiceStatus
{
	Locked = 0,
	Interpreted = 1,
	ArrivalRegistered = 2,
	DefinitiveBooked = 3,
	Canceled = 4,
	Waiting = 5,
	Certified = 6,
	Fail = 7,
	Verifiering = 8,
	Verified = 9,
	OCR = 10,
	// Other names callers use. ZalsaLioEntityFramework's SetStatus stamps time_statusN for each; the VB code keeps
	// int_status N with time_statusN, so each takes the number of its column.
	ManareViewOcrSent = Locked,
	None = Locked,
	Created = Interpreted,
	New = Interpreted,
	Registered = Interpreted,
	Imported = Interpreted,
	Completed = ArrivalRegistered,
	Saved = ArrivalRegistered,
	WaitingForWO = DefinitiveBooked,
	Finalized = DefinitiveBooked, // ZalsaLioExternalSyncVismaNet treats the text "3" as finalized
	InProgress = Canceled,
	Cancelled = Canceled,
	Approved = Waiting,
	Stored = Certified,
	Exported = Fail,
	Deleted = Verifiering,
	Error = Verified,
	ExportError = Error,
	ExportFailed = Error,
	ErrorFromExternalSystem = Error,
	UnprocessedOCR = OCR,
}
