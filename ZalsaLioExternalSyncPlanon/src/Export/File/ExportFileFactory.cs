/*
 * Registers the file export for configs with one ResourceType and assembles an ExportFile for
 * each. It reads ExportConfig from the sync config, gives a Planon client both API keys, and
 * builds a Melroro client on a new HttpClient.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using System.Collections.Generic;
using System.Net.Http;

namespace ZalsaLio.ExternalSync.Planon.Export.File
{
    /// <summary>
    /// Builds an ExportFile with new Planon and Melroro clients for each sync config.
    /// </summary>
    public class ExportFileFactory : IExternalSyncFactory
    {
        private readonly IWorkorderService _workorderService;
        private readonly ILogger<PlanonApiClient> _planonLogger;
        private readonly ILogger<ExportFile> _melroroLogger;

        public ExportFileFactory(
            IWorkorderService workorderService, 
            ILogger<ExportFile> melroroLogger,
            ILogger<PlanonApiClient> planonLogger)
        {
            _workorderService = workorderService;
            _melroroLogger = melroroLogger;
            _planonLogger = planonLogger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Matches only this exact value; ExportWorkorderFactory checks 0x17F, so these two
            // factories never claim the same config.
            return externalSyncConfig.ResourceType == 0x181;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ExportConfig(syncConfig);
            
            // The subscription key and the Planon API key come from the config and reach the
            // client as header name/value pairs.
            var headers = new Dictionary<string, string>
            {
                { "Ocp-Apim-Subscription-Key", config.PlanonSubscriptionKey },
                { "X-Planon-Key", config.PlanonApiKey }
            };
            
            // Each Create makes its own HttpClient, held by the Melroro client of that ExportFile.
            var http = new HttpClient();
            var plannonClient = new PlanonApiClient(config, headers, _planonLogger);
            var melroroClient = new ValbeTraClient(config.MelroroBaseUrl, http, config.ValbeTraKey, _melroroLogger);
            
            // The ExportFile logger serves both the Melroro client and ExportFile.
            return new ExportFile(config, plannonClient, melroroClient, _workorderService, _melroroLogger);
        }
    }

    /// <summary>
    /// Body that ExportFile.ExportPlanonFile sends to Planon; data holds the full file as a base64
    /// data URI and description repeats the filename.
    /// </summary>
    public class ExportFileRequest
    {
        public string filename { get; set; }
        public string description { get; set; }
        public string data { get; set; }
    }
}
