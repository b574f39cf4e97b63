/*
 * Maps one invoice line from the document's JSON. Most fields go through the flexible converters,
 * so text, numbers and value objects are accepted interchangeably.
 */
using System;
using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels
{
    /// <summary>
    /// https://jsapi.apiary.io/apis/public.jspec.org/reference/types/document/invoice/invoice_line
    /// </summary>
    public class JSpecInvoiceLine
    {
        /// <summary>
        /// A numeric id such as 3 arrives as the text "3".
        /// </summary>
        [JsonPropertyName("line_id"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? LineId { get; set; }
        [JsonPropertyName("line_number"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? LineNumber { get; set; }
        [JsonPropertyName("note"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? Note { get; set; }
        /// <summary>
        /// Quantity may be a bare number, text, or an object carrying a unit code in its
        /// attributes. Null or an array leaves it null despite the non-nullable type.
        /// </summary>
        [JsonPropertyName("quantity"), JsonConverter(typeof(ValueAttributesFlexibleConverter))]
        public JSpecValueAttributes Quantity { get; set; }
        /// <summary>
        /// With no converter, the unit price must be a JSON object or null.
        /// </summary>
        [JsonPropertyName("unit_price")]
        public JSpecUnitPrice UnitPrice { get; set; }


        [JsonPropertyName("line_amount"), JsonConverter(typeof(ValueAttributesFlexibleConverter))]
        public JSpecValueAttributes LineAmount { get; set; }
        [JsonPropertyName("accounting_cost"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? AccountingCost { get; set; }
        /// <summary>
        /// Dates use the serializer's default handling, so only ISO 8601 text reads; other formats
        /// throw.
        /// </summary>
        [JsonPropertyName("start_date")]
        public DateTime? StartDate { get; set; }
        [JsonPropertyName("end_date")]
        public DateTime? EndDate { get; set; }
        [JsonPropertyName("allowance_charge")]
        public JSpecAllowanceCharge[]? AllowanceCharge { get; set; }

        /// <summary>
        /// The item, like the tax, is read with default handling and must be an object or null.
        /// </summary>
        [JsonPropertyName("item")]
        public JSpecItem? Item{ get; set; }
        [JsonPropertyName("additional_document_id"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? AdditionalDocumentId { get; set; }
        [JsonPropertyName("additional_document_code"), JsonConverter(typeof(StringFlexibleConverter))]
        public string? AdditionalDocumentCode { get; set; }

        [JsonPropertyName("tax")]
        public JSpecTax? Tax { get; set; }
    }
}
