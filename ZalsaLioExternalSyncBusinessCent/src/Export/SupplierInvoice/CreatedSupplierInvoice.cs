/*
 * Wraps a sent supplier invoice request and the response it received as an export result.
 * DebugData serializes both as indented JSON under SENT and RECEIVED headings, and ReadBackId
 * parses the response's SupplierInvoiceId.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export.SupplierInvoice;

public class CreatedSupplierInvoice : IExternalSyncExportResult
{
    private readonly SupplierInvoiceRequest _sent;
    private readonly SupplierInvoiceResponse _received;

    public CreatedSupplierInvoice(SupplierInvoiceRequest sent, SupplierInvoiceResponse received)
    {
        _sent = sent;
        _received = received;
    }

    public string DebugData =>
        $"SENT:{Environment.NewLine}{JsonConvert.SerializeObject(_sent, Formatting.Indented)}"
        + $"{Environment.NewLine}{Environment.NewLine}"
        + $"RECEIVED:{Environment.NewLine}{JsonConvert.SerializeObject(_received, Formatting.Indented)}";

    /// <summary>
    /// int.Parse throws when the id is null or is not a whole number, for example a Guid string.
    /// </summary>
    public int? ReadBackId => int.Parse(_received.SupplierInvoiceId);
    public Guid? GuidId => null;

    public string UpdateId => null;
}
