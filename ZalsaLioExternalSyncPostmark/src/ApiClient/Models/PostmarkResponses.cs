/*
 * Json.NET targets for Postmark's answers to a send, an opens query and a bounces query. The lists
 * start empty, so an answer that omits them yields an empty list rather than null.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.Postmark.ApiClient.Models
{
    public class PostmarkResponse
    {
        public Guid MessageID { get; set; }
        public DateTime SubmittedAt { get; set; }
    }

    public class PostmarkOutboundOpenList
    {
        public List<PostmarkOpen> Opens { get; set; } = new List<PostmarkOpen>();
    }

    public class PostmarkOpen
    {
        public string Recipient { get; set; }
    }

    public class PostmarkBounces
    {
        public List<PostmarkBounce> Bounces { get; set; } = new List<PostmarkBounce>();
    }

    /// <summary>
    /// Type is read from the numeric TypeCode field, not from Postmark's textual Type field.
    /// </summary>
    public class PostmarkBounce
    {
        /// <summary>Postmark's bounce type code (1 = hard bounce, 2 = transient, ...).</summary>
        [JsonProperty("TypeCode")]
        public int Type { get; set; }
        public string Email { get; set; }
        public string Description { get; set; }
    }
}
