namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a default tax category keyed by number, not id, plus its description.
    /// </summary>
    public class Defaulttaxcategory {
        public string number { get; set; }
        public string description { get; set; }
    }
}
