/*
 * Export result for a created supplier invoice that keeps the posted request, the returned invoice
 * number and the local currency rate text, and exposes them as DebugData for inspection.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class CreatedSupplierInvoice : IExternalSyncExportResult
    {
        private readonly SupplierInvoiceRequest _sent;
        private readonly string _supplierInvoiceNumber;
        private readonly string _localCurrencyRate;

        public CreatedSupplierInvoice(SupplierInvoiceRequest sent, string supplierInvoiceNumber, string localCurrencyRate = null)
        {
            _sent = sent;
            _supplierInvoiceNumber = supplierInvoiceNumber;
            _localCurrencyRate = localCurrencyRate;
        }

        /// <summary>
        /// The request is serialized as indented JSON under "SENT:", and the number follows under
        /// "RECEIVED:". The rate text is appended on its own line only when it is not null or
        /// empty.
        /// </summary>
        public string DebugData =>
            $"SENT:{Environment.NewLine}{JsonConvert.SerializeObject(_sent, Newtonsoft.Json.Formatting.Indented)}{Environment.NewLine}{Environment.NewLine}RECEIVED:{Environment.NewLine}Supplier invoice number: {_supplierInvoiceNumber}{(string.IsNullOrEmpty(_localCurrencyRate) ? "" : $"{Environment.NewLine}{_localCurrencyRate}")}";

        public int? ReadBackId { get; }
        public Guid? GuidId { get; }
        public string UpdateId { get; }
    }
}
