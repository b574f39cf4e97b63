namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an item class with its type, id, description and the attributes defined for it.
    /// </summary>
    public class Itemclass {
        public string type { get; set; }
        public Attribute[] attributes { get; set; }
        public string id { get; set; }
        public string description { get; set; }
    }
}
