/*
 * Handles sync configs whose ResourceType is the Visma supplier invoice payment import. Each
 * Create builds a new config, token manager and API repository from the sync config's parameters.
 * It passes the shared payment service, invoice service and logger to a new
 * ImportSupplierInvoicePayment.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePaymentFactory : IExternalSyncFactory
    {
        private readonly IImportedSupplierInvoicePaymentService _service;
        private readonly IImportedSupplierInvoiceService _invoiceService;
        private readonly ITokenRepository _repository;
        /// <summary>
        /// Typed for ImportSupplierInvoicePayment because it is passed straight to that class's
        /// constructor, which asks for that logger type.
        /// </summary>
        private readonly ILogger<ImportSupplierInvoicePayment> _logger;

        public ImportSupplierInvoicePaymentFactory(IImportedSupplierInvoicePaymentService service, IImportedSupplierInvoiceService invoiceService, 
                                                   ITokenRepository repository, ILogger<ImportSupplierInvoicePayment> logger)
        {
            _service = service;
            _invoiceService = invoiceService;
            _repository = repository;
            _logger = logger;
        }
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportSupplierInvoicePaymentConfig(syncConfig);
            // Reading CompanyId throws when the config has no company, so no repository is built
            // for it.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _repository);
            // A new repository is built for each created sync, with this config's base URL and
            // credentials.
            return new ImportSupplierInvoicePayment(new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret), _service, _invoiceService, config, _logger);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ResourceType.ImportSupplierInvoicePaymentVismaEEkonomi;
        }
    }
}
