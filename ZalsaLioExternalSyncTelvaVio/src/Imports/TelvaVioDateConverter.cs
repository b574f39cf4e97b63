/*
 * Json.NET converter for nullable dates that reads and never writes.
 */
using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    /// <summary>
    /// Reads pickupslotdate ("2021-05-26"); an empty or unreadable date gives null.
    /// </summary>
    public class TelvaVioDateConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(DateTime?);

        /// <summary>
        /// A value Json.NET already parsed as a date is kept. A string goes through
        /// DateTime.TryParse in the current culture, and anything else gives null.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) =>
            reader.Value as DateTime? ?? (DateTime.TryParse(reader.Value as string, out var date) ? date : (DateTime?)null);

        public override bool CanWrite => false;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}
