/*
 * Supplies CustomerInvoiceCreateExport for models of the CustomerInvoice object type. The lookup,
 * pre-invoice, supplier invoice, attachment and token services are injected once and shared by
 * every export it creates. Each Create call builds a fresh TokenManager and
 * VismaEEkonomiRepository from that call's config. It also creates a logger per export, and passes
 * the config through so the export can read the company id, VAT percentage and attachment switch.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class CustomerInvoiceCreateExportFactory : IVismaEEkonomiExportFactory
{
    /// <summary>
    /// Object type compared against the model in AppliesTo.
    /// </summary>
    public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.CustomerInvoice;

    private readonly ITokenRepository _tokenRepository;
    private readonly IImportedArticleService _importedArticleService;
    private readonly IImportedCustomerService _importedCustomerService;
    private readonly IImportedProjectService _importedProjectService;
    private readonly IImportedProfitCenterService _importedProfitCenterService;
    private readonly IPreInvoiceService _preInvoiceService;
    /// <summary>
    /// Kept so that each Create call can make a logger categorized under
    /// CustomerInvoiceCreateExport.
    /// </summary>
    private readonly ILoggerFactory _loggerFactory;
    private readonly ISupplierInvoiceService _supplierInvoiceService;
    private readonly IAttachmentService _attachmentService;

    public CustomerInvoiceCreateExportFactory(ITokenRepository tokenRepository,
        IImportedArticleService importedArticleService,
        IImportedCustomerService importedCustomerService,
        IImportedProjectService importedProjectService,
        IImportedProfitCenterService importedProfitCenterService,
        IPreInvoiceService preInvoiceService,
        ISupplierInvoiceService supplierInvoiceService,
        IAttachmentService attachmentService,
        ILoggerFactory loggerFactory)
    {
        _tokenRepository = tokenRepository;
        _importedArticleService = importedArticleService;
        _importedCustomerService = importedCustomerService;
        _importedProjectService = importedProjectService;
        _importedProfitCenterService = importedProfitCenterService;
        _preInvoiceService = preInvoiceService;
        _supplierInvoiceService = supplierInvoiceService;
        _attachmentService = attachmentService;
        _loggerFactory = loggerFactory;
    }

    public bool AppliesTo(IExternalSyncModelResult model)
    {
        // True only when the model's object type equals CustomerInvoice.
        return model.ObjectType == ExternalSyncObjectType;
    }

    public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
    {
        // The token manager is keyed by the config's company id and identity URL; the repository
        // uses it together with the base URL and client credentials.
        var tokenService = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
        var repository = new VismaEEkonomiRepository(config.BaseUrl, tokenService, config.ClientId, config.ClientSecret);
        
        return new CustomerInvoiceCreateExport(repository,
            _importedArticleService,
            _importedCustomerService,
            _importedProjectService,
            _importedProfitCenterService,
            _preInvoiceService,
            _supplierInvoiceService,
            _attachmentService,
            _loggerFactory.CreateLogger<CustomerInvoiceCreateExport>(),
            config);
    }
}
