/*
 * Runs one rearrangement import pass. It fetches the list from the TelvaVio API and imports each
 * item as a work order using a rearrangement mapping model. For each save, it reports the new work
 * order id back to the API. Items that fail to import are logged and skipped without an export
 * call, and the run reports changes only if at least one import succeeded.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
	public class ImportRearrangementSync : BaseExternalSync
	{

		private IWorkorderImportService _workorderImportService;
		private IImportOrdersConfig _config;
		private ITelvaVioApi _telvaVioApi;
		private ILogger<ImportRearrangementSync> _logger;

		public ImportRearrangementSync(IWorkorderImportService workorderImportService, IImportOrdersConfig config, ITelvaVioApi telvaVioApi, ILogger<ImportRearrangementSync> logger)
		{
			_workorderImportService = workorderImportService;
			_config = config;
			_telvaVioApi = telvaVioApi;
			_logger = logger;
		}

		public override IExternalSyncResult Run()
		{
			_logger.LogInformation("Started Telvavio Import rearrangement order");
			// A null fetch result becomes an empty list, which ends the run with NoChanges.
			List<ImportedRearrangementDto> rearrangementList = _telvaVioApi.FetchRearrangementList()?.ToList() ?? Enumerable.Empty<ImportedRearrangementDto>().ToList();
			_logger.LogTrace($" TelvaVio Import Number of rearrangements:{rearrangementList.Count()}");

			if (!rearrangementList.Any())
			{
				return NoChanges();
			}

			bool anySaved = false;
			foreach (var imported in rearrangementList)
			{
				// Each item gets its own mapping model built from the shared config.
				var result = _workorderImportService.Import(new TelvaVioRearrangementDynamicMappingModel(imported.Item, _config));
				if (!result.Success)
				{
					_logger.LogInformation("Ext ref " + imported.Item.FId + " is not saved to db, probably already exists");
					continue;
				}

				anySaved = true;

				_logger.LogInformation(imported.Item.FId + " is saved to db");
				_logger.LogInformation($"Exporting rekylref {result.Result.Id} on telvavio {imported.Item.FId}");
				// Sends the new work order id to the API under the item's FId, only after a
				// successful save.
				_telvaVioApi.ExportRearrangementMelroroId(result.Result.Id, imported.Item.FId);
			}

			// Items that were fetched but never saved still count as no changes.
			if (!anySaved)
			{
				return NoChanges();
			}

			return CompletedWithChanges();
		}
	}

}
