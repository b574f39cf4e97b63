/*
 * Pulls webshop orders from the TelvaVio API and fetches the article rows for each order. It
 * passes each order, its articles and the config to the workorder import service through a
 * TelvavioWorkOrderDynamicMappingModel. For every order the service saves, the new workorder Id is
 * sent back to TelvaVio against that order's F_id. Run reports changes when at least one import
 * succeeded, and otherwise reports no changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.DynamicMapping;


namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public class ImportOrderSync : BaseExternalSync
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IImportOrdersConfig _config;
        private readonly ITelvaVioApi _telvaVioApi;
        private readonly ILogger<ImportOrderSync> _logger;
 
        public ImportOrderSync(IWorkorderImportService workorderImportService, IImportOrdersConfig config, ITelvaVioApi telvaVioApi, ILogger<ImportOrderSync> logger)
        {
            _workorderImportService = workorderImportService;
            _config = config;
            _telvaVioApi = telvaVioApi;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("Started Telvavio Import webshop order");

            // A null result from FetchOrderList becomes an empty list, so the empty check below
            // covers both cases.
            var orderList = _telvaVioApi.FetchOrderList()?.ToList() ?? new List<ImportedOrderDto>();
            _logger.LogTrace(" TelvaVio Import Updates Number of updated workorders:" + orderList.Count());

            if (!orderList.Any())
            {
                return NoChanges();
            }

            var importSuccessful = false;
            foreach (var imported in orderList)
            {
                // Articles are fetched with one API call per order, keyed by the order's F_id. A
                // null result becomes an empty list, so the mapping model always receives a list.
                var articleList = _telvaVioApi.FetchArticleList(imported.Item.F_id)?.ToList() ??
                                  new List<ImportedArticleDto>();

                _logger.LogTrace(" TelvaVio Import Updates Number of updated article rows:" + articleList.Count());
                var result = _workorderImportService.Import(new TelvavioWorkOrderDynamicMappingModel(imported, articleList, _config));
                // A failed import is only logged, and nothing is exported for that order. The loop
                // then moves on to the next order.
                if (!result.Success)
                {
                    _logger.LogInformation(imported.Item.F_id + " is not saved to db,probably already exists");
                }
                else
                {
                    importSuccessful = true;
                    _logger.LogTrace(imported.Item.F_id + " is saved to db");
                    _logger.LogTrace($"Exporting melroro{result.Result.Id} to telvavio {imported.Item.F_id}");
                    // The export runs only after a successful save, because it needs
                    // result.Result.Id from the saved workorder.
                    _telvaVioApi.ExportMelroroId(result.Result.Id, imported.Item.F_id);

                } 
            }

            // Example: if three orders arrive and only the second saves, the result is
            // CompletedWithChanges. If all three fail, the result is NoChanges.
            return importSuccessful ? CompletedWithChanges() : NoChanges();
        }
    }
}
