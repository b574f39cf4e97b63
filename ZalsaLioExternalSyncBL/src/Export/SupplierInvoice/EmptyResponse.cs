/*
 * Export result with nothing to report: DebugData returns null, and the three id properties are
 * never set.
 */
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
{
    public class EmptyResponse : IExternalSyncExportResult
    {
        public string DebugData => null;
        public int? ReadBackId { get; }
        public Guid? GuidId { get; }
        public string UpdateId { get; }
    }
}
