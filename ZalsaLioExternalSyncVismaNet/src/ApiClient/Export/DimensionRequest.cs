/*
 * Request body for writing dimension segment values. It is an array of SegmentValue entries whose
 * JSON names come straight from the lowercase property names, since no JsonProperty attributes are
 * used.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{

    public class DimensionRequest
    {
        public SegmentValue[] segmentValues { get; set; }
    }

    public class SegmentValue
    {
        /// <summary>
        /// operation and value are bare strings, not Value wrappers.
        /// </summary>
        public string operation { get; set; }
        
        public string value { get; set; }

        public Value<string>? description { get; set; }

        public Value<bool>? active { get; set; }
    }
}
