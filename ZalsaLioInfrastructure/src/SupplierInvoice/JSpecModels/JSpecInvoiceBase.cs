/*
 * Root of an invoice document: a leniently read version number and the array of invoice lines.
 */
using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;
/// <summary>
/// https://jsapi.apiary.io/previews/public.jspec.org/types/document/invoice
/// </summary>
public class JSpecInvoiceBase
{
    /// <summary>
    /// Text like "2022.9" reads as 2022.9, while "Document/2022.9" does not parse and reads as
    /// null.
    /// </summary>
    [JsonPropertyName("jspec_version"), JsonConverter(typeof(DoubleFlexibleConverter))]
    public double? JSpecVersion { get; set; }
    [JsonPropertyName("invoice_lines")]
    public JSpecInvoiceLine[] InvoiceLines { get; set; } = default!;
}
