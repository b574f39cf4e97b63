/*
 * Checks whether an external sync config is an e-supplier-invoice config and, for each such
 * config, builds a SupplierInvoiceSync. Create wraps the raw config in a
 * SupplierInvoiceSyncConfig, gets a repository for that config's base URL, and hands both to the
 * new sync with the factory's injected services. Create does not repeat the AppliesTo check, so it
 * will build a sync for any config it is given.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Import
{
    /// <summary>
    /// Builds one sync per matching config. The services and logger are shared by every sync it
    /// creates.
    /// </summary>
    public class SupplierInvoiceSyncFactory : IExternalSyncFactory
    {
        private readonly ISupplierInvoiceService _service;
        private readonly ICentralESupplierInvoiceRepositoryFactory _repositoryFactory;
        /// <summary>
        /// Read only inside Create, when each sync's config is built.
        /// </summary>
        private readonly ISystemOptions _systemOptions;
        private readonly IReferenceSegmentParserStrategy _referenceSegmentParserStrategy;
        private readonly IWorkorderService _workorderService;
        private readonly IProjectService _projectService;
        private readonly ISalesmanService _salesmanService;
        /// <summary>
        /// Typed to SupplierInvoiceSync rather than to the factory, because it is passed unchanged
        /// to each sync this factory builds.
        /// </summary>
        private readonly ILogger<SupplierInvoiceSync> _logger;

        public SupplierInvoiceSyncFactory(ISupplierInvoiceService service,
            ICentralESupplierInvoiceRepositoryFactory repositoryFactory,
            ISystemOptions systemOptions,
            IReferenceSegmentParserStrategy strategy,
            IWorkorderService workorderService,
            IProjectService projectService,
            ISalesmanService salesmanService,
            ILogger<SupplierInvoiceSync> logger)
        {
            _service = service;
            _repositoryFactory = repositoryFactory;
            _systemOptions = systemOptions;
            _referenceSegmentParserStrategy = strategy;
            _workorderService = workorderService;
            _projectService = projectService;
            _salesmanService = salesmanService;
            _logger = logger;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Only configs with ResourceType 288 are handled by this factory.
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ESupplierInvoice;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // A fresh config and repository per sync config. The repository base URL comes from
            // the system options, not from the sync config.
            var config = new SupplierInvoiceSyncConfig(syncConfig, _systemOptions);
            // BaseUrl is taken from the config built just above, so that config must exist before
            // the repository is requested.
            var repository = _repositoryFactory.Create(config.BaseUrl);

            // The arguments follow the SupplierInvoiceSync constructor order. The workorder,
            // project and salesman services come after the parser strategy, and the logger comes
            // last.
            return new SupplierInvoiceSync(_service, config, repository, _referenceSegmentParserStrategy, _workorderService, _projectService, _salesmanService, _logger);
        }
    }
}
