/*
 * Holds the invoice request that was sent and the response that was received. DebugData shows both
 * as indented JSON under SENT and RECEIVED headings. ReadBackId is the pre-invoice id returned by
 * Business Central, while GuidId and UpdateId are always null.
 */
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.Core.Services.ExternalSync;
using System;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Invoice;

public class CreatedInvoice : IExternalSyncExportResult
{
    private readonly InvoiceRequest _sent;
    private readonly InvoiceResponse _received;

    public CreatedInvoice(InvoiceRequest sent, InvoiceResponse received)
    {
        _sent = sent;
        _received = received;
    }
    public string DebugData => $"SENT:{Environment.NewLine}{JsonConvert.SerializeObject(_sent, Formatting.Indented)}{Environment.NewLine}{Environment.NewLine}" +
                               $"RECEIVED:{Environment.NewLine}{JsonConvert.SerializeObject(_received, Formatting.Indented)}";
    /// <summary>
    /// int.Parse throws if the response carries no PreInvoiceId or a value that is not an integer.
    /// </summary>
    public int? ReadBackId => int.Parse(_received.PreInvoiceId);
    public Guid? GuidId => null;
    public string UpdateId => null;
}
