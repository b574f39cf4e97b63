/*
 * JSON converter for OwnerData. Read buffers the whole current value and then deserializes its raw
 * text with the same options; Write hands the value straight to the serializer.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public sealed class OwnerDataConverter : JsonConverter<OwnerData>
    {
        public override OwnerData Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options)
        {
            var document = JsonDocument.ParseValue(ref reader);

            // ParseValue leaves the reader on the value's last token, so any array, such as an
            // empty [], gives null instead of an OwnerData.
            if (reader.TokenType == JsonTokenType.EndArray) return null;

            return JsonSerializer.Deserialize<OwnerData>(document.RootElement.GetRawText(), options);
        }

        public override void Write(Utf8JsonWriter writer, OwnerData value, JsonSerializerOptions options)
        {
            JsonSerializer.Serialize(writer, value, options);
        }
    }
}
