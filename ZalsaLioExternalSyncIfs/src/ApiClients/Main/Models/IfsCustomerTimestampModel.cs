using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models
{
    /// <summary>
    /// A row of the QuickReport_&lt;name&gt;() query view, e,g
    /// {
    ///     "C1_CUSTOMER_ID": "201740",
    ///     "C2_LAST_MODIFIED_TIME_": "2024-06-09T18:16:16Z"
    /// }
    /// </summary>
    public class IfsCustomerTimestampModel
    {
        /// <summary>
        /// Only this id is used. Blank ids are dropped before the second query.
        /// </summary>
        [JsonPropertyName("C1_CUSTOMER_ID")]
        public string CustomerId { get; set; }

        /// <summary>
        /// Filtering on this column happens in the query; the value itself is not read afterwards.
        /// </summary>
        [JsonPropertyName("C2_LAST_MODIFIED_TIME_")]
        public DateTime? LastModifiedTime { get; set; }
    }
}
