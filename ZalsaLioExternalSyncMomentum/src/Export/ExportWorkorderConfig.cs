/*
 * Gives the sync config's generic parameter slots export-specific names: output folder, remark
 * text and article type. CompanyId and FetchFrom, which the query reads, come from the base class.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
	public class ExportWorkorderConfig : BaseExternalSyncConfig
	{
		private readonly ExternalSyncConfig _syncConfig;

		public ExportWorkorderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
		{
			_syncConfig = syncConfig;
		}

		public string Folder => _syncConfig.Parameter1;
		public string Anmarkning => _syncConfig.Parameter2;
		public string ArtikelTyp => _syncConfig.Parameter3;
	}
}
