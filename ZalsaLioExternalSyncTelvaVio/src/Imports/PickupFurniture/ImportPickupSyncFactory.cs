/*
 * Matches sync configs to the TelvaVio pickup-furniture import and builds a new ImportPickupSync
 * for each matching config. Only the import service and the logger are shared across calls.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;


namespace ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture
{
	/// <summary>
	/// Builds pickup sync runs. It applies only to configs whose ResourceType equals the pickup-furniture
	/// import type.
	/// </summary>
	public class ImportPickupSyncFactory : IExternalSyncFactory
	{
		private readonly IWorkorderImportService _workorderImportService;
		private readonly ILogger<ImportPickupSync> _logger;

		public ImportPickupSyncFactory(IWorkorderImportService workorderImportService, ILogger<ImportPickupSync> logger)
		{
			_workorderImportService = workorderImportService;
			_logger = logger;

		}
		public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
		{
			return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportTelvaVioPickUpFurniture;
		}

		public IExternalSync Create(ExternalSyncConfig syncConfig)
		{
			// The config wrapper built from syncConfig goes both to the API client and to the
			// sync. Inside the sync it supplies the mapping model's company and default project.
			var config = new ImportOrdersConfig(syncConfig);
			// A separate API client is built on each Create call from the config's Url and Token,
			// so each run talks to its own config's endpoint.
			var telvaVioApi = new TelvaVioWebApi(config.Url, config.Token);
			return new ImportPickupSync(_workorderImportService, config, telvaVioApi, _logger);
		}
	}
}
