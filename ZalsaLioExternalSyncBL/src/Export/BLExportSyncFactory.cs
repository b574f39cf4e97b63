/*
 * Supplies BLExportSync instances for configs of the BL API export type, sharing one injected
 * handler across all of them.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export {
	public class BLExportSyncFactory : IExternalSyncFactory {
		private readonly IBLExportHandler _blExportHandler;

		public BLExportSyncFactory (
			IBLExportHandler blExportHandler
		) {
			_blExportHandler = blExportHandler;
		}

		public bool AppliesTo (ExternalSyncConfig externalSyncConfig) {
			// ResourceType is stored as an int, so the enum is cast for the comparison.
			return externalSyncConfig.ResourceType == (int)ExternalSyncType.ExportBLApi;
		}

		public IExternalSync Create (ExternalSyncConfig syncConfig)
		{
			return new BLExportSync(_blExportHandler, syncConfig);
		}
	}
}
