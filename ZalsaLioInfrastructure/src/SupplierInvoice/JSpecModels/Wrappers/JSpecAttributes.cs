using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;

/// <summary>
/// Standard structure for attributes are removed and replaced with our own custom one. See https://jsapi.apiary.io/apis/public.jspec.org/reference/types/general/unit_code
/// </summary>
public class JSpecAttributes
{
    /// <summary>
    /// Each attribute may arrive as text, a number or a nested value object, and is always stored
    /// as text.
    /// </summary>
    [JsonPropertyName("currencyID"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? currencyID { get; set; }
    [JsonPropertyName("unitCode"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? UnitCode { get; set; }
    [JsonPropertyName("name"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? Name { get; set; }
    [JsonPropertyName("schemeID"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? SchemeID { get; set; }
}
