namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a default receipt-to reference as an id and a description.
    /// </summary>
    public class Defaultreceiptto {
        public string id { get; set; }
        public string description { get; set; }
    }
}
