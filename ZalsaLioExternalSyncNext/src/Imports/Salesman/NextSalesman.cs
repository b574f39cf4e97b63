/*
 * Holds one salesman record as read from the Next API's JSON, with each property bound to a
 * lowercase JSON key. SalesmanSync filters these records on Email, Changed and Active before
 * importing them.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Next.Imports.Salesman
{
    public class NextSalesman
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        /// <summary>
        /// SalesmanSync keeps an email only when every record sharing it has a Changed value
        /// strictly later than FetchFrom.
        /// </summary>
        [JsonPropertyName("changed")]
        public DateTime Changed { get; set; }

        [JsonPropertyName("changeduserid")]
        public int ChangedUserId { get; set; }

        [JsonPropertyName("created")]
        public DateTime Created { get; set; }

        [JsonPropertyName("createduserid")]
        public int CreatedUserId { get; set; }

        /// <summary>
        /// When several records share an email, a record with true here is picked ahead of an
        /// inactive one.
        /// </summary>
        [JsonPropertyName("active")]
        public bool Active { get; set; }

        /// <summary>
        /// Records with a null or empty email are dropped before import.
        /// </summary>
        [JsonPropertyName("email")]
        public string Email { get; set; }

        [JsonPropertyName("employeeno")]
        public string EmployeeNo { get; set; }

        [JsonPropertyName("id06")]
        public string Id06 { get; set; }

        [JsonPropertyName("login")]
        public string Login { get; set; }

        [JsonPropertyName("name")]
        public string Name { get; set; }

        [JsonPropertyName("primarygroupid")]
        public int PrimaryGroupId { get; set; }

        [JsonPropertyName("signature")]
        public string Signature { get; set; }
    }
}
