/*
 * Registers the workorder export for configs with ResourceType 0x17F and builds an ExportWorkorder
 * for each. It gives a Planon client both Planon keys as headers and builds a Melroro client on a
 * fresh HttpClient.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using System.Collections.Generic;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.Planon.Export.Workorder
{
    /// <summary>
    /// Builds an ExportWorkorder with its own Planon and Melroro clients for each sync config.
    /// </summary>
    public class ExportWorkorderFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        /// <summary>
        /// Logger for PlanonApiClient; ExportWorkorder itself logs through the other field.
        /// </summary>
        private readonly ILogger<PlanonApiClient> _logger;
        private readonly ILogger<ExportWorkorder> _melroroLogger;

        public ExportWorkorderFactory(
            IWorkorderService workorderService, 
            ILogger<PlanonApiClient> logger,
            ILogger<ExportWorkorder> melroroLogger)
        {
            _workorderService = workorderService;
            _logger = logger;
            _melroroLogger = melroroLogger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Differs from the 0x181 checked by ExportFileFactory, so a config is claimed by at
            // most one of these two factories.
            return externalSyncConfig.ResourceType == 0x17F;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportConfig(syncConfig);
            var headers = new Dictionary<string, string>
            {
                { "Ocp-Apim-Subscription-Key", config.PlanonSubscriptionKey },
                { "X-Planon-Key", config.PlanonApiKey }
            };
            var plannonClient = new PlanonApiClient(config, headers, _logger);
            
            // A new HttpClient per Create, owned by that Melroro client.
            var httpClient = new HttpClient();
            // The ExportWorkorder logger is also passed to the Melroro client, so its output is
            // logged under that category.
            var melroroClient = new ValbeTraClient(config.MelroroBaseUrl, httpClient, config.ValbeTraKey, _melroroLogger);
            
            // The Planon and Melroro clients are new instances per config, so syncs share only the
            // workorder service and the loggers.
            return new ExportWorkorder(config, plannonClient, _workorderService, melroroClient, _melroroLogger);
        }
    }
}
