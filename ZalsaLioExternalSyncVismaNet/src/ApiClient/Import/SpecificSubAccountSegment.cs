namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// Holds one allowed value of a sub-account segment: segment id, value, description, active
    /// flag and timestamps.
    /// </summary>
    public class SpecificSubAccountSegment {
        public int segmentId { get; set; }

        /// <summary>
        /// Value binds to the key valueId, not value. Without this attribute the property would
        /// stay null on read.
        /// </summary>
        [JsonProperty("valueId")]
        public string Value { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("active")]
        public bool Active { get; set; }
        public string timeStamp { get; set; }
        public DateTime lastModified { get; set; }
    }
}
