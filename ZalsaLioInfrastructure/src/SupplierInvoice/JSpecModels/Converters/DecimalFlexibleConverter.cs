/*
 * Reads a nullable decimal from a JSON number, from text, or from a value object whose Value field
 * holds the digits. Writes a value back as a plain JSON number.
 */
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Wrappers;
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters
{
    public class DecimalFlexibleConverter : JsonConverter<decimal?>
    {
        public override decimal? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.String:
                    // Read as the invoice lines read theirs: a dot or comma decimal in any
                    // culture, and empty or unparseable text as null.
                    return Utils.ParseDecimal(reader.GetString());
                case JsonTokenType.Number:
                    return reader.GetDecimal();
                case JsonTokenType.StartObject:
                    // The object form parses Value with invariant culture and thousands separators
                    // allowed, so "1,234.50" gives 1234.50. A missing Value gives 0, and
                    // unparseable text throws FormatException instead of reading as null.
                    var attributes = JsonSerializer.Deserialize<JSpecValueAttributes>(ref reader, options);
                    return decimal.Parse(attributes?.Value ?? "0", NumberStyles.Number, CultureInfo.InvariantCulture);
                case JsonTokenType.Null:
                    return null;
                default:
                    // Booleans and arrays are rejected with a JsonException.
                    throw new JsonException($"Unexpected token {reader.TokenType} for Decimal ValueAttributes");
            }
        }

        public override void Write(Utf8JsonWriter writer, decimal? value, JsonSerializerOptions options)
        {
            if (value.HasValue)
                writer.WriteNumberValue(value.Value);
            else
                JsonSerializer.Serialize(writer, value, options);
        }
    }
}
