/*
 * Runs one pickup import pass. It fetches pickup orders from the TelvaVio API and imports each one
 * as a work order through the import service. For each order that is saved, it sends the new work
 * order id back to the API under the order's FId. The run reports no changes when nothing was
 * fetched or nothing was saved, and completed with changes when at least one import succeeded.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;
using System.Linq;


namespace ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture
{
	public class ImportPickupSync : BaseExternalSync
	{
		private IWorkorderImportService _workorderImportService;
		private IImportOrdersConfig _config;
		private ITelvaVioApi _telvaVioApi;
		private ILogger<ImportPickupSync> _logger;
		public ImportPickupSync(IWorkorderImportService workorderImportService, IImportOrdersConfig config, ITelvaVioApi telvaVioApi, ILogger<ImportPickupSync> logger)
		{
			_workorderImportService = workorderImportService;
			_config = config;
			_telvaVioApi = telvaVioApi;
			_logger = logger;
		}

		public override IExternalSyncResult Run()
		{
			_logger.LogInformation("Started Telvavio Import pickup order");
			// A null fetch result becomes an empty list, so the run ends with NoChanges instead of
			// throwing.
			var pickUpOrderList = _telvaVioApi.FetchPickUpOrderList()?.ToList() ?? Enumerable.Empty<ImportedPickUpFurnitureDto>().ToList();
			_logger.LogTrace($" TelvaVio Import Updates Number of updated pickuporders:{pickUpOrderList.Count()}");

			if (!pickUpOrderList.Any())
			{
				return NoChanges();
			}

			bool anySaved = false;
			foreach (var imported in pickUpOrderList)
			{
				var result = _workorderImportService.Import(new TelvaVioPickupFurnitureDynamicMappingModel(imported.Item, _config));
				// A failed import is logged and skipped. No export call is made for that item, and
				// the loop goes on with the rest.
				if (!result.Success)
				{
					_logger.LogInformation(imported.Item.FId + " is not saved to db, probably already exists");
					continue;
				}

				// The flag is set on the first successful import and never reset, so it decides
				// the final result.
				anySaved = true;

				_logger.LogTrace(imported.Item.FId + " is saved to db");
				_logger.LogInformation($"Exporting {result.Result.Id} on telvavio {imported.Item.FId}");
				// This runs only after Success was checked, so result.Result is read only for
				// saved orders.
				_telvaVioApi.ExportPickUpFurnitureMelroroId(result.Result.Id, imported.Item.FId);
			}

			// This is reached when items were fetched but every import failed, which still counts
			// as no changes.
			if (!anySaved)
			{
				return NoChanges();
			}

			return CompletedWithChanges();
		}
	}

}
