using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;

/// <summary>
/// AllowanceCharge object within the jspec.
/// </summary>
public class JSpecAllowanceCharge
{
    /// <summary>
    /// The charge is an addition when true else a discount
    /// </summary>
    [JsonPropertyName("charge_indicator"), JsonConverter(typeof(BooleanFlexibleConverter))]
    public bool? ChargeIndicator { get; set; } = default!;
    /// <summary>
    /// Some codes are built in, see https://jsapi.apiary.io/previews/public.jspec.org/types/general/business-process-type-identifier-code-list
    /// </summary>
    [JsonPropertyName("reason_code"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? ReasonCode { get; set; }
    /// <summary>
    /// Like "FREIGHT"
    /// </summary>
    [JsonPropertyName("reason"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? Reason { get; set; }
    /// <summary>
    /// Used for tax calculations when not deriving tax from the amount itself. Example 0,15.
    /// </summary>
    [JsonPropertyName("multiplier_factor_numeric"), JsonConverter(typeof(DecimalFlexibleConverter))]
    public decimal? MultiplierFactorNumeric { get; set; }
    /// <summary>
    /// Monetary total of all AllowanceCharge at the subtotal level. Example 5,00. Note that this is the total for all charges at a level, that means for a document level, with 3 allowances that each are of 10 Units the total is 30,00 not 10,00.
    /// </summary>
    [JsonPropertyName("amount"), JsonConverter(typeof(DecimalFlexibleConverter))]
    public decimal? Amount { get; set; }
    /// <summary>
    /// The base used for the new amount calculations, related to percentage charges. line Quantity times Unit price. Example 50.00. Can be left empty when not a percentage based charge.
    /// </summary>
    [JsonPropertyName("base_amount"), JsonConverter(typeof(DecimalFlexibleConverter))]
    public decimal? BaseAmount { get; set; }
    /// <summary>
    /// Contains the Tax scheme that is applied to the allowance
    /// </summary>
    [JsonPropertyName("tax")]
    public JSpecTax? Tax { get; set; }
}
