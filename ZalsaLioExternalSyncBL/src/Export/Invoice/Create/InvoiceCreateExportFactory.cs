namespace ZalsaLio.ExternalSync.BL.Export.Invoice.Create
{
    using Microsoft.Extensions.Logging;

    using ZalsaLio.Core.Services.Attachment;
    using ZalsaLio.Core.Services.ExternalSync;
    using ZalsaLio.Core.Services.PreInvoice;
    using ZalsaLio.Core.Services.SupplierInvoice;
    using ZalsaLio.Core.Types.Enums;
    using ZalsaLio.ExternalSync.BL.ApiClient;
    using ZalsaLio.ExternalSync.BL.ApiClient.Models;

    /// <summary>
    /// Specifies the <see cref="InvoiceCreateExportFactory"/>.
    /// </summary>
    public class InvoiceCreateExportFactory : IBLExportFactory
    {
        /// <summary>
        /// Builds invoice create exports. The services and logger are shared, while the repository
        /// and API client are made per config.
        /// </summary>
        private readonly IBLRepositoryFactory _factory;
        private readonly IPreInvoiceService _preInvoiceService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IAttachmentService _attachmentService;
        private readonly ILogger<InvoiceCreateExport> _logger;

        /// <summary>
        /// Initializes a new instance of the <see cref="InvoiceCreateExportFactory"/> class.
        /// </summary>
        /// <param name="factory">The <see cref="IBLRepositoryFactory"/>.</param>
        /// <param name="preInvoiceService">The <see cref="PreInvoiceService"/>.</param>
        /// <param name="supplierInvoiceService">The <see cref="ISupplierInvoiceService"/>.</param>
        /// <param name="attachmentService">The <see cref="IAttachmentService"/>.</param>
        public InvoiceCreateExportFactory(
            IBLRepositoryFactory factory,
            IPreInvoiceService preInvoiceService,
            ISupplierInvoiceService supplierInvoiceService,
            IAttachmentService attachmentService,
            ILogger<InvoiceCreateExport> logger)
        {
            this._factory = factory;
            this._preInvoiceService = preInvoiceService;
            this._supplierInvoiceService = supplierInvoiceService;
            this._attachmentService = attachmentService;
            this._logger = logger;
        }

        /// <summary>
        /// Gets the <see cref="ExternalSyncObjectType"/>.
        /// </summary>
        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.Invoice;

        /// <summary>
        /// The applies to.
        /// </summary>
        /// <param name="model">
        /// The model.
        /// </param>
        /// <returns>
        /// The <see cref="bool"/>.
        /// </returns>
        public bool AppliesTo(IExternalSyncModelResult model)
        {
            // Only new invoices are handled here. Updates of the same object type are left to
            // other factories.
            return model.ObjectType == this.ExternalSyncObjectType && !model.IsUpdate();
        }

        /// <summary>
        /// The create.
        /// </summary>
        /// <param name="config">
        /// The config.
        /// </param>
        /// <returns>
        /// The <see cref="IBLExportProvider"/>.
        /// </returns>
        public IBLExportProvider Create(ExportSyncConfig config)
        {
            // Both the repository and the API client are built from this config on every call, so
            // exports for different configs never share credentials or clients.
            var repository = this._factory.Create(config.ClientId, config.ClientSecret, config.PublicKey);
            var client = new BjornLundenApiClient(config);

            // The config is passed on as well, because the export reads the attachment switch and
            // VAT accounts from it.
            return new InvoiceCreateExport(repository, client, this._preInvoiceService, this._supplierInvoiceService, this._attachmentService, config, this._logger);
        }
    }
}
