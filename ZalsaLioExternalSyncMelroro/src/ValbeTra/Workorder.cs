/*
 * Gives the shape of one workorder row as it comes back from the workorder query. Each property is
 * bound to one JSON name through System.Text.Json attributes. Under that serializer, nullable
 * properties become null when the JSON value is null or missing. Non-nullable ints keep 0 when the
 * name is missing, and a JSON null there makes deserialization fail with a JsonException. Only
 * part of these properties is copied into WorkorderDtoResult by GetNewWorkorders.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    /// <summary>
    /// Holds one workorder as the service returns it in JSON. Each JsonPropertyName must match a
    /// name in the $select list in ValbeTraRepository.GetNewWorkorders. A property whose name is
    /// not selected keeps its default value after deserialization.
    /// </summary>
    public class Workorder
    {

        /// <summary>
        /// Copied to WorkorderDtoResult.Id. Because it is a non-nullable int, a missing id leaves
        /// 0.
        /// </summary>
        [JsonPropertyName("id")]
        public int Id { get; set; }

        /// <summary>
        /// Under System.Text.Json's default handling, the value must be an ISO 8601 date string;
        /// another format makes deserialization fail.
        /// </summary>
        [JsonPropertyName("start")]
        public DateTime? Start { get; set; }

        /// <summary>
        /// Kept as raw text and passed to the result unchanged, with no parsing.
        /// </summary>
        [JsonPropertyName("time")]
        public string Time { get; set; }

        [JsonPropertyName("ordermarking")]
        public string Ordermarking { get; set; }

        [JsonPropertyName("contactphone")]
        public string Contactphone { get; set; }

        [JsonPropertyName("contactperson")]
        public string Contactperson { get; set; }

        [JsonPropertyName("contactemail")]
        public string Contactemail { get; set; }

        [JsonPropertyName("workingsite")]
        public string Workingsite { get; set; }

        [JsonPropertyName("description")]
        public string Description { get; set; }

        /// <summary>
        /// Default System.Text.Json name matching is case-sensitive, so this name must keep its
        /// capital N to match the service field and the $select entry.
        /// </summary>
        [JsonPropertyName("projectNumber")]
        public string ProjectNumber { get; set; }

        /// <summary>
        /// Copied as a number into WorkorderDtoResult.Status. A JSON null here fails
        /// deserialization because the type is not nullable.
        /// </summary>
        [JsonPropertyName("status")]
        public int Status { get; set; }

        /// <summary>
        /// Copied into the result's Project.CustomText1, not into the workorder's own CustomText1.
        /// </summary>
        [JsonPropertyName("project_customtext1")]
        public string ProjectCustomtext1 { get; set; }

        /// <summary>
        /// Nullable so that a workorder without a project can be read. GetNewWorkorders turns null
        /// into a Project.Id of 0.
        /// </summary>
        [JsonPropertyName("project_id")]
        public int? ProjectId { get; set; }

        [JsonPropertyName("workorder_external_system")]
        public string ExternalSystem { get; set; }

        [JsonPropertyName("city")]
        public string City { get; set; }

        [JsonPropertyName("postcode")]
        public string Postcode { get; set; }

        /// <summary>
        /// Under System.Text.Json defaults, a quoted numeric string is not read into an int?, so
        /// each custom field must arrive as a JSON number or null.
        /// </summary>
        [JsonPropertyName("custom1")]
        public int? Custom1 { get; set; }

        [JsonPropertyName("custom2")]
        public int? Custom2 { get; set; }

        [JsonPropertyName("custom3")]
        public int? Custom3 { get; set; }

        [JsonPropertyName("custom4")]
        public int? Custom4 { get; set; }

        [JsonPropertyName("custom5")]
        public int? Custom5 { get; set; }

        [JsonPropertyName("custom6")]
        public int? Custom6 { get; set; }

        [JsonPropertyName("custom7")]
        public int? Custom7 { get; set; }

        [JsonPropertyName("custom8")]
        public int? Custom8 { get; set; }

        [JsonPropertyName("custom9")]
        public int? Custom9 { get; set; }

        [JsonPropertyName("custom10")]
        public int? Custom10 { get; set; }

        [JsonPropertyName("custom11")]
        public int? Custom11 { get; set; }

        [JsonPropertyName("custom12")]
        public int? Custom12 { get; set; }

        [JsonPropertyName("custom13")]
        public int? Custom13 { get; set; }

        [JsonPropertyName("custom14")]
        public int? Custom14 { get; set; }

        [JsonPropertyName("custom15")]
        public int? Custom15 { get; set; }

        [JsonPropertyName("custom16")]
        public int? Custom16 { get; set; }

        [JsonPropertyName("custom17")]
        public int? Custom17 { get; set; }

        [JsonPropertyName("custom18")]
        public int? Custom18 { get; set; }

        [JsonPropertyName("custom19")]
        public int? Custom19 { get; set; }

        [JsonPropertyName("custom20")]
        public int? Custom20 { get; set; }

        [JsonPropertyName("custom21")]
        public int? Custom21 { get; set; }

        [JsonPropertyName("custom22")]
        public int? Custom22 { get; set; }

        [JsonPropertyName("custom23")]
        public int? Custom23 { get; set; }

        [JsonPropertyName("custom24")]
        public int? Custom24 { get; set; }

        [JsonPropertyName("custom25")]
        public int? Custom25 { get; set; }

        [JsonPropertyName("custom26")]
        public int? Custom26 { get; set; }

        [JsonPropertyName("custom27")]
        public int? Custom27 { get; set; }

        [JsonPropertyName("custom28")]
        public int? Custom28 { get; set; }

        [JsonPropertyName("custom29")]
        public int? Custom29 { get; set; }

        [JsonPropertyName("custom30")]
        public int? Custom30 { get; set; }

        /// <summary>
        /// Copied to WorkorderDtoResult.CustomText1. Customtext1 is the only customtext property
        /// GetNewWorkorders copies.
        /// </summary>
        [JsonPropertyName("customtext1")]
        public string Customtext1 { get; set; }

        [JsonPropertyName("customtext2")]
        public string Customtext2 { get; set; }

        [JsonPropertyName("customtext3")]
        public string Customtext3 { get; set; }

        [JsonPropertyName("customtext4")]
        public string Customtext4 { get; set; }

        [JsonPropertyName("customtext5")]
        public string Customtext5 { get; set; }

        [JsonPropertyName("customtext6")]
        public string Customtext6 { get; set; }

        [JsonPropertyName("customtext7")]
        public string Customtext7 { get; set; }

        [JsonPropertyName("customtext8")]
        public string Customtext8 { get; set; }

        [JsonPropertyName("customtext9")]
        public string Customtext9 { get; set; }

        [JsonPropertyName("customtext10")]
        public string Customtext10 { get; set; }

        [JsonPropertyName("customtext11")]
        public string Customtext11 { get; set; }

        [JsonPropertyName("customtext12")]
        public string Customtext12 { get; set; }

        [JsonPropertyName("customtext13")]
        public string Customtext13 { get; set; }

        [JsonPropertyName("customtext14")]
        public string Customtext14 { get; set; }

        [JsonPropertyName("customtext15")]
        public string Customtext15 { get; set; }

        [JsonPropertyName("customtext16")]
        public string Customtext16 { get; set; }

        [JsonPropertyName("customtext17")]
        public string Customtext17 { get; set; }

        [JsonPropertyName("customtext18")]
        public string Customtext18 { get; set; }

        [JsonPropertyName("customtext19")]
        public string Customtext19 { get; set; }

        [JsonPropertyName("customtext20")]
        public string Customtext20 { get; set; }

        [JsonPropertyName("customtext21")]
        public string Customtext21 { get; set; }

        [JsonPropertyName("customtext22")]
        public string Customtext22 { get; set; }

        [JsonPropertyName("customtext23")]
        public string Customtext23 { get; set; }

        [JsonPropertyName("customtext24")]
        public string Customtext24 { get; set; }

        [JsonPropertyName("customtext25")]
        public string Customtext25 { get; set; }

        [JsonPropertyName("customtext26")]
        public string Customtext26 { get; set; }

        [JsonPropertyName("customtext27")]
        public string Customtext27 { get; set; }

        [JsonPropertyName("customtext28")]
        public string Customtext28 { get; set; }

        [JsonPropertyName("customtext29")]
        public string Customtext29 { get; set; }

        [JsonPropertyName("customtext30")]
        public string Customtext30 { get; set; }
    }
}
