/*
 * Builds customer-invoice import jobs. AppliesTo picks out the configs of the matching resource
 * type. Create wraps such a config, builds an API client from it, and hands both, with the
 * injected services and logger, to a new job.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoiceFile;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CustomerInvoices
{
    public class ImportCustomerInvoicesFactory : IExternalSyncFactory
    {
        private readonly IImportedInvoiceService _invoiceService;
        private readonly IImportedInvoiceFileService _invoiceFileService;
        private readonly IProjectSegmentsParser _projectSegmentsParser;
        private readonly ILogger<ImportCustomerInvoices> _logger;

        public ImportCustomerInvoicesFactory(IImportedInvoiceService invoiceService, IImportedInvoiceFileService invoiceFileService, IProjectSegmentsParser projectSegmentsParser, ILogger<ImportCustomerInvoices> logger)
        {
            _invoiceService = invoiceService;
            _invoiceFileService = invoiceFileService;
            _projectSegmentsParser = projectSegmentsParser;
            _logger = logger;
        }
        /// <summary>
        /// The stored integer ResourceType is compared with the enum value, so a config of any
        /// other type returns false and is left to other factories.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportBusinessCentralCustomerInvoices;
        }

        /// <summary>
        /// Each call makes a new config wrapper and client, while the injected services and logger
        /// are shared by every job this factory creates.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomerInvoicesConfig(syncConfig);
            // The client is built from the config, which as an AuthenticationConfiguration also
            // carries the connection settings.
            var client = new BusinessCentralApiClient(config);

            return new ImportCustomerInvoices(config, client, _invoiceService, _invoiceFileService, _projectSegmentsParser, _logger);
        }
    }
}
