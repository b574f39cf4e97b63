/*
 * An export result with no content: all four members return null.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class NotReadyForExportResult : IExternalSyncExportResult
    {
        public string DebugData => null;
        public int? ReadBackId => null;
        public Guid? GuidId => null;
        public string UpdateId => null;
    }
}
