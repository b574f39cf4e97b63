using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;


/// <summary>
/// Value wrapper for quantity, to keep track of UnitCodes.
/// https://jsapi.apiary.io/apis/public.jspec.org/reference/types/general/invoice_total_amount
/// </summary>
public class JSpecValueAttributes
{
    /// <summary>
    /// Numbers are converted to text on read, so callers must parse Value themselves.
    /// </summary>
    [JsonPropertyName("value"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? Value { get; set; } = default!;
    [JsonPropertyName("attributes")]
    public JSpecAttributes? Attributes { get; set; }
}
