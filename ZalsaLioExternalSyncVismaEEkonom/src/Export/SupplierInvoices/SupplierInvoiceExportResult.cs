/*
 * Export result for a supplier invoice. DebugData shows the payload built during the export as
 * JSON, serialized again on each read, so later changes to that payload show up.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    public class SupplierInvoiceExportResult : IExternalSyncExportResult
    {
        private readonly SupplierInvoiceExport _supplierInvoice;

        public string DebugData => JsonConvert.SerializeObject(_supplierInvoice);
        public int? ReadBackId { get; }
        public Guid? GuidId { get; }
        public string UpdateId { get; }

        public SupplierInvoiceExportResult(SupplierInvoiceExport supplierInvoice)
        {
            _supplierInvoice = supplierInvoice;
        }
    }
}
