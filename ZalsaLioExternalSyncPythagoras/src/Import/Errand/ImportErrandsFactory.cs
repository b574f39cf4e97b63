/*
 * Creates ImportErrands for matching sync configs, building its config, a Pythagoras client and a
 * Melroro client fresh from each ExternalSyncConfig.
 */
using System;
using System.Net.Http;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Pythagoras.Api;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Pythagoras.Import.Errand
{
    /// <summary>
    /// Builds an errand import for sync configs of resource type 342. It creates a Pythagoras
    /// client and a Melroro client from the config parameters.
    /// </summary>
    public class ImportErrandsFactory : IExternalSyncFactory
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IHttpClientFactory _httpClientFactory;
        /// <summary>
        /// Typed for ImportErrands because it is passed straight on to it and to the Melroro
        /// client.
        /// </summary>
        private readonly ILogger<ImportErrands> _logger;

        public ImportErrandsFactory(IWorkorderImportService workorderImportService, ILogger<ImportErrands> logger, IHttpClientFactory httpClientFactory)
        {
            _workorderImportService = workorderImportService;
            _logger = logger;
            _httpClientFactory = httpClientFactory;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportPythagorasErrands;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportErrandsConfig(syncConfig);
            // PythagorasApi takes the key first, then the base URL.
            var pythagorasApi = new PythagorasApi(config.ApiKey, config.BaseUrl);
            
            // new Uri throws when ValbeTraUrl is null or not an absolute URL, so a bad Parameter4
            // fails at creation, before Run.
            var melroroClient = ValbeTraClient.Create(
                _httpClientFactory,
                new Uri(config.ValbeTraUrl),
                config.ValbeTraKey,
                _logger
            );

            // The same logger instance is shared by the Melroro client and the import.
            return new ImportErrands(pythagorasApi, melroroClient, config, _workorderImportService, _logger);
        }
    }
}
