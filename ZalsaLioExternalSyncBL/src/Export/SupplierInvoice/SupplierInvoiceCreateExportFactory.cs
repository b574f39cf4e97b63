namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
{
    using ZalsaLio.Core.Services.ExternalSync;
    using ZalsaLio.Core.Services.SupplierInvoice;
    using ZalsaLio.Core.Types.Enums;

    /// <summary>
    /// Specifies the <see cref="SupplierInvoiceCreateExportFactory"/>.
    /// </summary>
    public class SupplierInvoiceCreateExportFactory : IBLExportFactory
    {
        /// <summary>
        /// Builds supplier invoice create exports. Each export gets a repository made from the
        /// credentials of its own config.
        /// </summary>
        private readonly IBLRepositoryFactory _repositoryFactory;
        private readonly ISupplierInvoiceService _service;

        /// <summary>
        /// Initializes a new instance of the <see cref="SupplierInvoiceCreateExportFactory"/> class.
        /// </summary>
        /// <param name="repositoryFactory">The <see cref="IBLRepositoryFactory"/>.</param>
        /// <param name="service">The <see cref="ISupplierInvoiceService"/>.</param>
        public SupplierInvoiceCreateExportFactory(IBLRepositoryFactory repositoryFactory, ISupplierInvoiceService service)
        {
            this._repositoryFactory = repositoryFactory;
            this._service = service;
        }

        /// <summary>
        /// Gets the <see cref="ExternalSyncObjectType"/>.
        /// </summary>
        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.SupplierInvoice;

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
            // Only new supplier invoices are handled here. Updates of the same object type are
            // left to other factories.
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
            // A new repository is created on every call, so different configs never share
            // credentials. The config is also passed on for the verification series prefix.
            return new SupplierInvoiceCreateExport(
                this._repositoryFactory.Create(config.ClientId, config.ClientSecret, config.PublicKey),
                this._service,
                config);
        }
    }
}
