namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using Newtonsoft.Json;

    /// <summary>
    /// Holds an invoice contact with a numeric contactId and a name. The email, phone and fax
    /// properties are PascalCase and pinned by JsonProperty to their lowercase keys.
    /// </summary>
    public class Invoicecontact {
        public int contactId { get; set; }
        public string name { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("phone1")]
        public string Phone1 { get; set; }

        [JsonProperty("phone2")]
        public string Phone2 { get; set; }

        [JsonProperty("fax")]
        public string Fax { get; set; }
    }
}
