/*
 * Describes the product on an invoice line. Each text field reads leniently from text, a number or
 * a value object, and the standard identification keeps its attributes.
 */
using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;

/// <summary>
/// An item that represents an invoice line, sales item or shipment line at jspec json. Not a fully defined interface.
/// https://jsapi.apiary.io/apis/public.jspec.org/reference/types/general/sales_item
/// </summary>
public class JSpecItem
{
    [JsonPropertyName("name"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? Name { get; set; }
    [JsonPropertyName("description"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? Description { get; set; }
    [JsonPropertyName("buyers_identification"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? BuyersIdentification { get; set; }
    /// <summary>
    /// A code sent as the number 12345678901234 exceeds Int32, so it goes through decimal and still
    /// reads as "12345678901234".
    /// </summary>
    [JsonPropertyName("sellers_identification"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? SellersIdentification { get; set; }
    /// <summary>
    /// Unlike the other identifiers, this one keeps its attributes, such as a schemeID, alongside
    /// Value.
    /// </summary>
    [JsonPropertyName("standard_identification"), JsonConverter(typeof(ValueAttributesFlexibleConverter))]
    public JSpecValueAttributes StandardIdentification { get; set; }
    [JsonPropertyName("origin_country"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? OriginCountry { get; set; }
    
    /// <summary>
    /// Read through the string converter, so a number or a value object also yields text, with any
    /// attributes dropped.
    /// </summary>
    [JsonPropertyName("classification_code"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? ClassificationCode { get; set; }

    [JsonPropertyName("additional_name"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? AdditionalName { get; set; }
    [JsonPropertyName("additional_value"), JsonConverter(typeof(StringFlexibleConverter))]
    public string? AdditionalValue { get; set; }
}
