/*
 * Export result for a created invoice draft. DebugData is the draft as JSON, and GuidId is the
 * API's draft id parsed with Guid.Parse, which throws on a null or malformed id. ReadBackId is
 * fixed at 1 and UpdateId is never assigned.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class CustomerInvoiceExportResult : IExternalSyncExportResult
{
    private readonly CustomerInvoiceDraftExport _invoice;
    private readonly Guid? _guidId;

    public string DebugData => JsonConvert.SerializeObject(_invoice);
    public Guid? GuidId => _guidId;
    public string UpdateId { get; }
    public int? ReadBackId { get; } = 1;

    public CustomerInvoiceExportResult(CustomerInvoiceDraftExport invoice, string guidId)
    {
        _invoice = invoice;
        _guidId = Guid.Parse(guidId);
    }
}
