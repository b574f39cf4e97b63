/*
 * Reads a nullable bool from a JSON literal or from text and turns anything else into null; writes
 * it back as a JSON boolean or null.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels.Converters
{
    public class BooleanFlexibleConverter : JsonConverter<bool?>
    {
        public override bool? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.True:
                    return true;
                case JsonTokenType.False:
                    return false;
                case JsonTokenType.String:
                    // bool.TryParse ignores case and surrounding whitespace, so " TRUE " reads as
                    // true, while "yes" or "1" read as null.
                    if (bool.TryParse(reader.GetString(), out var b))
                        return b;
                    return null;
                case JsonTokenType.Null:
                    return null;
                // Numbers such as 1 also read as null rather than failing.
                default:
                    return null;
            }
        }

        public override void Write(Utf8JsonWriter writer, bool? value, JsonSerializerOptions options)
        {
            if (value.HasValue)
                writer.WriteBooleanValue(value.Value);
            else
                writer.WriteNullValue();
        }
    }
}
