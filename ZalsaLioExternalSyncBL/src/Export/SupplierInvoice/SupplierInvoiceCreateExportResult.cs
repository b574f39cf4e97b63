namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
{
    using System;

    using BlInfoApiWrapper.Dto;

    using Newtonsoft.Json;

    using ZalsaLio.Core.Services.ExternalSync;

    /// <summary>
    /// Specifies the <see cref="SupplierInvoiceCreateExportResult"/>.
    /// </summary>
    public class SupplierInvoiceCreateExportResult : IExternalSyncExportResult
    {
        /// <summary>
        /// Carries the sent supplier invoice for debugging only.
        /// </summary>
        private readonly PostSupplierInvoiceRequestItem _supplierInvoice;

        /// <summary>
        /// Initializes a new instance of the <see cref="SupplierInvoiceCreateExportResult"/> class.
        /// </summary>
        /// <param name="invoice">
        /// The invoice.
        /// </param>
        public SupplierInvoiceCreateExportResult(PostSupplierInvoiceRequestItem invoice)
        {
            this._supplierInvoice = invoice;
        }

        /// <summary>
        /// Gets a JSON serialized representation of the <see cref="ExternalSyncObjectData"/>.
        /// </summary>
        public string DebugData => JsonConvert.SerializeObject(this._supplierInvoice);

        /// <summary>
        /// Gets the ReadBackId.
        /// </summary>
        public int? ReadBackId { get; }

        /// <summary>
        /// Gets the GuidId.
        /// </summary>
        public Guid? GuidId { get; }

        /// <summary>
        /// Gets the identifier in the target system.
        /// </summary>
        /// <remarks>Used when the source data has being updated in the source system.</remarks>
        public string UpdateId { get; }
    }
}
