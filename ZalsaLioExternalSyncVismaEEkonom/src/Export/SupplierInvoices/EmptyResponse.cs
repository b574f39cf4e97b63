/*
 * Export result whose four properties have no setters and are never assigned, so each stays null.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    public class EmptyResponse : IExternalSyncExportResult
    {
        public string DebugData { get; }
        public int? ReadBackId { get; }
        public Guid? GuidId { get; }
        public string UpdateId { get; }
    }
}
