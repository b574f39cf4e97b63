/*
 * Export result for a created supplier: DebugData serializes the supplier to JSON on every read,
 * while ReadBackId, GuidId and UpdateId are never assigned and stay null.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Suppliers
{
    public class SupplierExportResult : IExternalSyncExportResult
    {
        private readonly SupplierExport _supplier;

        public string DebugData => JsonConvert.SerializeObject(_supplier);
        public int? ReadBackId { get; }
        public Guid? GuidId { get; }
        public string UpdateId { get; }

        public SupplierExportResult(SupplierExport supplier)
        {
            _supplier = supplier;
        }
    }
}
