/*
 * Reads a nullable double from a JSON number, from text, or from a value object with a Value
 * field, and writes a value back as a plain JSON number. It backs the invoice's version field.
 */
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters
{
    public class DoubleFlexibleConverter : JsonConverter<double?>
    {
        public override double? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.String:
                    // Read with a dot decimal, as the value object below; text like "abc" reads
                    // as null.
                    return double.TryParse(reader.GetString(), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var d) ? d : (double?)null;
                case JsonTokenType.Number:
                    // Reads the JSON number directly, so 2022.9 stays 2022.9 with no culture
                    // involved.
                    return reader.GetDouble();
                case JsonTokenType.StartObject:
                    var attributes = JsonSerializer.Deserialize<JSpecValueAttributes>(ref reader, options);
                    // A missing Value reads as 0, while text that does not parse throws
                    // FormatException instead of giving null.
                    return double.Parse(attributes?.Value ?? "0", CultureInfo.InvariantCulture);
                case JsonTokenType.Null:
                    return null;
                default:
                    // Booleans and arrays end in a JsonException.
                    throw new JsonException($"Unexpected token {reader.TokenType} for Decimal ValueAttributes"); 
            }
        }

        public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
        {
            if (value.HasValue)
                writer.WriteNumberValue(value.Value);
            else
                JsonSerializer.Serialize(writer, value, options);
        }
    }
}
