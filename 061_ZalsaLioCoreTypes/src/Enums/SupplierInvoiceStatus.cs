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
}
