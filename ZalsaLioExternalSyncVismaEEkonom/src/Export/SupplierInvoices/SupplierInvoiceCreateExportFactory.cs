/*
 * Supplies the supplier-invoice export provider. It claims every StandardCost model, whether new
 * or updated. For each config it builds a token manager and API repository for that company, then
 * passes them to a new SupplierInvoiceCreateExport together with the lookup services, the invoice
 * service and the logger.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    public class SupplierInvoiceCreateExportFactory : IVismaEEkonomiExportFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly IImportedProfitCenterService _importedProfitCenterService;
        private readonly IImportedProjectService _importedProjectService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        /// <summary>
        /// Typed to the export class, so log entries from the provider carry that class as their
        /// category.
        /// </summary>
        private readonly ILogger<SupplierInvoiceCreateExport> _logger;

        public SupplierInvoiceCreateExportFactory(ITokenRepository tokenRepository, IImportedProfitCenterService importedProfitCenterService,
            IImportedProjectService importedProjectService, ISupplierInvoiceService supplierInvoiceService, ILogger<SupplierInvoiceCreateExport> logger)
        {
            _tokenRepository = tokenRepository;
            _importedProfitCenterService = importedProfitCenterService;
            _importedProjectService = importedProjectService;
            _supplierInvoiceService = supplierInvoiceService;
            _logger = logger;
        }

        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.StandardCost;

        public bool AppliesTo(IExternalSyncModelResult model)
        {
            // Unlike the project factories, this one has no IsUpdate() test, so updated models
            // also go through this create provider.
            return model.ObjectType == ExternalSyncObjectType;
        }

        public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
        {
            // Built anew on each call, so each provider uses the URLs, client credentials and
            // company id of its own config.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
            var vismaEEkonomiRepository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);
            return new SupplierInvoiceCreateExport(vismaEEkonomiRepository, _importedProfitCenterService, _importedProjectService, _supplierInvoiceService, config, _logger);
        }
    }
}
