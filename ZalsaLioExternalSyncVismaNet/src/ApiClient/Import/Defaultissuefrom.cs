namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a default issue-from reference as an id and a description.
    /// </summary>
    public class Defaultissuefrom {
        public string id { get; set; }
        public string description { get; set; }
    }
}
