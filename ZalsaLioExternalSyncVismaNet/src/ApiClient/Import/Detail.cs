namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a generic id and description pair.
    /// </summary>
    public class Detail {
        public string id { get; set; }
        public string description { get; set; }
    }
}
