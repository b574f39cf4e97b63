namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a default warehouse reference as an id and a description.
    /// </summary>
    public class Defaultwarehouse {
        public string id { get; set; }
        public string description { get; set; }
    }
}
