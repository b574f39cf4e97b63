using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ZalsaLio.ExternalSync.Planon.ApiClient.Import
{
    /// <summary>
    /// One entry of the changed-orders list.
    /// </summary>
    public class WorkorderSummary
    {
        public string number { get; set; }
        public DateTime? start_date { get; set; }
    }

    /// <summary>
    /// A Planon order in full. It goes on as the import's Data, so the fields not named here are
    /// kept and sent on too.
    /// </summary>
    public class Workorder
    {
        public string number { get; set; }
        public string status { get; set; }
        public Property property { get; set; }
        public DateTime? start_date { get; set; }
        public DateTime? reported_on { get; set; }
        public List<Comment> comments { get; set; }
        public List<Attachment> attachments { get; set; }
        [JsonExtensionData]
        public IDictionary<string, JToken> Other { get; set; }
    }

    public class Property
    {
        public string code { get; set; }
        [JsonExtensionData]
        public IDictionary<string, JToken> Other { get; set; }
    }

    public class Comment
    {
        public string start_date { get; set; }
        public string comment { get; set; }
        public string inserted_by { get; set; }
    }

    /// <summary>
    /// data is a data URI ("data:...;base64,...").
    /// </summary>
    public class Attachment
    {
        public string filename { get; set; }
        public string data { get; set; }
    }
}
