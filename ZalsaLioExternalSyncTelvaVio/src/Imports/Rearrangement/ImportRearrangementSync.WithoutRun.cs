/*
 * Holds what a rearrangement import sync works with: the workorder import service, the
 * import-orders config, a TelvaVio API client and a logger. All four are supplied through the
 * constructor and kept in read-only fields.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi;
using ZalsaLio.Core.Types.Enum;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class ImportRearrangementSync : BaseExternalSync
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IImportOrdersConfig _config;
        private readonly ITelvaVioApi _telvaVioApi;
        private readonly ILogger<ImportRearrangementSync> _logger;

        /// <summary>
        /// Each argument is stored as given. The fields cannot be reassigned after construction, so
        /// they stay the same for the instance's whole lifetime.
        /// </summary>
        public ImportRearrangementSync(
            IWorkorderImportService workorderImportService, 
            IImportOrdersConfig config, 
            ITelvaVioApi telvaVioApi,
            ILogger<ImportRearrangementSync> logger)
        {
            _workorderImportService = workorderImportService;
            _config = config;
            _telvaVioApi = telvaVioApi;
            _logger = logger;
        }
    }
}
