/*
 * Chooses this import for configurations with a particular resource type and builds it. It creates
 * the import configuration, a Planon client with subscription-key and API-key headers, and a
 * client for the target system over a new HttpClient, then passes all of them to ImportWorkorders.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using Melroro.ApiClient.Client;
using System.Collections.Generic;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.Planon.Import.Workorders;

public class ImportWorkordersFactory : IExternalSyncFactory
{
    private readonly ILogger<ImportWorkorders> _logger;
    private readonly ILogger<PlanonApiClient> _planonLogger;

    public ImportWorkordersFactory(ILogger<ImportWorkorders> logger, ILogger<PlanonApiClient> planonLogger)
    {
        _logger = logger;
        _planonLogger = planonLogger;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // Matches only configurations whose resource type equals this constant.
        const int IMPORT_Workorder = 382;
        return externalSyncConfig.ResourceType == IMPORT_Workorder;
    }
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        // Building the configuration parses Parameter8 and Parameter16 here, before either client
        // is created.
        var config = new ImportWorkordersConfig(syncConfig);

        var headers = new Dictionary<string, string>
        {
            ["Ocp-Apim-Subscription-Key"] = config.PlanonSubscriptionKey,
            ["X-Planon-Key"] = config.PlanonApiKey
        };

        // This HttpClient serves only the Melroro client. The Planon client is built from the
        // config and headers alone.
        var httpClient = new HttpClient();
        var planonClient = new PlanonApiClient(config, headers, _planonLogger);
        // The target-system client gets the ImportWorkorders logger and the key from Parameter10.
        var melroroClient = new ValbeTraClient(config.MelroroBaseUrl, httpClient, config.ValbeTraKey, _logger);

        return new ImportWorkorders(config, planonClient, melroroClient, _logger);
    }
}
