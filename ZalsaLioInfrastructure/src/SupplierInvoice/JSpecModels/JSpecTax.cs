using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;

/// <summary>
/// Source: https://jsapi.apiary.io/apis/public.jspec.org/reference/types/general/tax_scheme
/// 
/// A tax is the obligatory contribution levied by a state on income and a variety of other transactions (sales, property, imports) for government revenue.
/// This object represents taxes at JSpec documents.
/// </summary>
public class JSpecTax
{
    /// <summary>
    /// A tax id sent as a number is stored as its text form.
    /// </summary>
    [JsonPropertyName("tax_id"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? TaxId { get; set; } = default!;
    /// <summary>
    /// The rate is kept as text, so 15 and "15" both read as "15", and no numeric parsing happens
    /// here.
    /// </summary>
    [JsonPropertyName("tax_rate"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? TaxRate { get; set; } = default!;
    /// <summary>
    /// Tax amount levied based on the tax rate. Example 5,00.
    /// </summary>
    [JsonPropertyName("tax_amount"), JsonConverter(typeof(DecimalFlexibleConverter))]
    public decimal? TaxAmount { get; set; } = default!;
    /// <summary>
    /// A flag indicating whether the tax is a percentage of the invoiceline amount, constant amount, or a tax mix.
    /// </summary>
    [JsonPropertyName("tax_scheme"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? TaxScheme { get; set; } = default!;
}
