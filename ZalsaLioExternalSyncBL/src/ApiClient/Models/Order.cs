using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Models
{
    /// <summary>
    /// Represents an order with its identifier and entity identifier.
    /// </summary>
    public class Order : OrderBase
    {
        /// <summary>
        /// The internal identifier of the order.
        /// </summary>
        [JsonProperty(PropertyName = "id")]
        public int Id { get; set; }

        /// <summary>
        /// The entity identifier of the order.
        /// </summary>
        [JsonProperty(PropertyName = "entityId")]
        public int EntityId { get; set; }
    }
}
