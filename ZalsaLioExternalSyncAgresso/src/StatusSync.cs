namespace ZalsaLio.ExternalSync.Agresso
{
	/// <summary>
	/// external_sync_config.int_status; 2 (SyncStatus.Resync) asks an import to start over.
	/// </summary>
	enum StatusSync
	{
		FORCE = 2
	}
}

// SyncHandler imports these two namespaces and uses nothing from them.
namespace ZalsaLio.ExternalSync.Agresso.Enum { }
namespace ZalsaLio.EntityFramework.Models.EntityFramework { }
