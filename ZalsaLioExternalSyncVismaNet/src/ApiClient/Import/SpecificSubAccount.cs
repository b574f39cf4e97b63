/*
 * Describes one sub-account segment definition: segment id, description, length, timestamp,
 * validation and auto-number flags, consolidation settings and its list of allowed values.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    using Newtonsoft.Json;

    public class SpecificSubAccount {
        public int segmentId { get; set; }
        public string description { get; set; }
        public int length { get; set; }
        public string timeStamp { get; set; }
        public DateTime lastModified { get; set; }
        public bool validate { get; set; }

        /// <summary>
        /// The values arrive under segmentValues. Because the property name differs entirely from
        /// that key, removing this attribute would leave the array null.
        /// </summary>
        [JsonProperty("segmentValues")]
        public SpecificSubAccountSegment[] SubAccount { get; set; }
        public bool isAutoNumber { get; set; }
        public int consolNumChar { get; set; }
        public int consolOrder { get; set; }
    }
}
