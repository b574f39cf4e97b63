using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels
{
    /// <summary>
    /// A description of the unit price of an item represented through JSPEC json.
    /// </summary>
    public class JSpecUnitPrice
    {
        /// <summary>
        /// Contains the currency and price per unit net of any percentage discount. Excluded from the price is any TAX/VAT amount to be added. Example 10,20 (that is 10 and 20 cents).
        /// </summary>
        [JsonPropertyName("price_amount"), JsonConverter(typeof(ValueAttributesFlexibleConverter))]
        public JSpecValueAttributes PriceAmount { get; set; }
        /// <summary>
        /// Base quantity stays text, so a numeric value like 1 reads as "1".
        /// </summary>
        [JsonPropertyName("base_quantity"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? BaseQuantity { get; set; } = default!;
        /// <summary>
        /// Accepts JSON true/false or the strings "true"/"false". Other scalars read as null rather
        /// than raising an error.
        /// </summary>
        [JsonPropertyName("allowance_charge_indicator"), JsonConverter(typeof(BooleanFlexibleConverter))]
        public bool? AllowanceChargeIndicator { get; set; } = default!;
        /// <summary>
        /// Monetary total of all AllowanceCharge at pre-line and price level. Example 5,00. Is typically where a region is based on the wholesale price and we have allowances to only price level (we do not allow category charges).
        /// </summary>
        [JsonPropertyName("allowance_charge_amount"), JsonConverter(typeof(DecimalFlexibleConverter))]
        public decimal? AllowanceChargeAmount { get; set; } = default!;
        /// <summary>
        /// Unparseable text yields 0, while JSON null stays null, so 0 and absent are distinct
        /// here.
        /// </summary>
        [JsonPropertyName("allowance_charge_base_amount"), JsonConverter(typeof(DecimalFlexibleConverter))]
        public decimal? AllowanceChargeBaseAmount { get; set; } = default!;

        /// <summary>
        /// Currency Code in ISO 4217 format.
        /// </summary>
        [JsonPropertyName("currency_code"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? CurrencyCode { get; set; } = default!;
    }
}
