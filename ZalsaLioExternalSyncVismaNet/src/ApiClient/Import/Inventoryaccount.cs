namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an inventory account reference given as type, number and description strings.
    /// </summary>
    public class Inventoryaccount {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
