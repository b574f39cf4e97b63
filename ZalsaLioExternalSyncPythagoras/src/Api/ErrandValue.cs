/*
 * Holds one typed value of an errand, with each field mapped to its JSON name through
 * System.Text.Json attributes; the client's methods that read and write errand values use
 * ErrandValueTypeValue instead.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public class ErrandValue
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("uid")]
        public string Uid { get; set; }

        [JsonPropertyName("value")]
        public string Value { get; set; }

        [JsonPropertyName("searchableValue")]
        public string SearchableValue { get; set; }

        /// <summary>
        /// Nullable, so an absent type id stays null instead of becoming 0.
        /// </summary>
        [JsonPropertyName("valueTypeId")]
        public int? ValueTypeId { get; set; }

        [JsonPropertyName("valueTypeName")]
        public string ValueTypeName { get; set; }

        [JsonPropertyName("valueTypeValueType")]
        public string ValueTypeValueType { get; set; }

        /// <summary>
        /// The display flags are nullable bools, so a missing or null flag in the JSON stays null
        /// and can be told apart from an explicit false.
        /// </summary>
        [JsonPropertyName("displayInMapMarker")]
        public bool? DisplayInMapMarker { get; set; }

        [JsonPropertyName("displayInList")]
        public bool? DisplayInList { get; set; }

        [JsonPropertyName("displayInSuperSearch")]
        public bool? DisplayInSuperSearch { get; set; }

        [JsonPropertyName("displayInBudget")]
        public bool? DisplayInBudget { get; set; }

        [JsonPropertyName("displayInApp")]
        public bool? DisplayInApp { get; set; }

        [JsonPropertyName("displayIndex")]
        public int? DisplayIndex { get; set; }

        [JsonPropertyName("referenceType")]
        public string ReferenceType { get; set; }
    }
}
