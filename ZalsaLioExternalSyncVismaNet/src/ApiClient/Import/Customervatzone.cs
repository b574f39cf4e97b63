namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a customer VAT zone as an id and a description.
    /// </summary>
    public class Customervatzone {
        public string id { get; set; }

        public string description { get; set; }
    }
}
