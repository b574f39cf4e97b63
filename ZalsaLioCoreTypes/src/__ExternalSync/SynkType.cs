namespace ZalsaLio.Core.Types.__ExternalSync
{
	/// <summary>
	/// external_sync_config.int_status as ZalsaLioExternalSyncVismaEEkonom reads it: 2 is a resync (ExternalSyncConfig.Resync).
	/// </summary>
	public enum SynkType
	{
		Resynk = 2,
	}
}
