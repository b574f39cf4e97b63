/*
 * Reads a nullable string from JSON text, a number or a value object, so fields that senders type
 * inconsistently all arrive as text. Writes it back as a JSON string or null.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters
{
    public class StringFlexibleConverter : JsonConverter<string?>
    {
        public override string? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.String:
                    return reader.GetString();
                    
                case JsonTokenType.Number:
                    // An integer that fits Int32, like 42, prints as "42". Larger or fractional
                    // numbers go through decimal and print in the current culture, so 12.5 may
                    // become "12,5".
                    return reader.TryGetInt32(out var number) ? number.ToString() : reader.GetDecimal().ToString();
                    
                case JsonTokenType.StartObject:
                    var valueAttributes = JsonSerializer.Deserialize<JSpecValueAttributes>(ref reader, options);
                    // Only Value is kept; any attributes such as a currency are dropped.
                    return valueAttributes?.Value;
                    
                case JsonTokenType.Null:
                    return null;
                    
                default:
                    // Booleans and arrays end in a JsonException.
                    throw new JsonException($"Unexpected token {reader.TokenType} for String ValueAttributes");
            }
        }

        public override void Write(Utf8JsonWriter writer, string? value, JsonSerializerOptions options)
        {
            if (value != null)
                writer.WriteStringValue(value);
            else
                JsonSerializer.Serialize(writer, value, options);
        }
    }
}
