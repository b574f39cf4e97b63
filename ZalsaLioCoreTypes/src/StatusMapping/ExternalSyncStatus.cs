namespace ZalsaLio.Core.Types.StatusMapping
{
	/// <summary>
	/// The work order statuses ZalsaLioExternalSyncTelvaVio reports back: 2 to 5, the ones its API maps
	/// (WorkorderStatus Completed, Billing, Invoiced, Canceled).
	/// </summary>
	public enum ExternalSyncStatus
	{
		COMPLETED = 2,
		READY = 3,
		FAILED = 4,
		CANCELLED = 5,
	}
}
