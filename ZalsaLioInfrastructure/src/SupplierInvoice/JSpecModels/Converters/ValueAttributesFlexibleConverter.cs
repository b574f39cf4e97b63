/*
 * Reads a value object that may arrive as text, a number or a full object, so quantities and
 * amounts always carry their digits in Value as text. On write, a value with no attributes goes
 * out as a bare string; otherwise the full object is written.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters
{
    public class ValueAttributesFlexibleConverter : JsonConverter<JSpecValueAttributes?>
    {
        public override JSpecValueAttributes? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.String:
                    // Wrap string into ValueAttributes
                    return new JSpecValueAttributes { Value = reader.GetString() };
                    
                case JsonTokenType.StartObject:
                    // Deserialize as normal object
                    return JsonSerializer.Deserialize<JSpecValueAttributes>(ref reader, options);
                    
                // Decimal keeps the scale that was sent, so 5.50 becomes "5.50" and 5 becomes "5".
                // The text uses the current culture's decimal separator.
                case JsonTokenType.Number:
                    // Wrap number into ValueAttributes with string value
                    return new JSpecValueAttributes { Value = reader.GetDecimal().ToString() };
                    
                case JsonTokenType.Null:
                // Null and an array both leave the property null.
                case JsonTokenType.StartArray:
                    return null;
                    
                default:
                    // Booleans end in a JsonException.
                    throw new JsonException($"Unexpected token {reader.TokenType} for JSpecValueAttributes");
            }
        }

        public override void Write(Utf8JsonWriter writer, JSpecValueAttributes? value, JsonSerializerOptions options)
        {
            if (value.Attributes == null && value.Value != null)
                writer.WriteStringValue(value.Value);
            else
                JsonSerializer.Serialize(writer, value, options);
        }
    }
}
