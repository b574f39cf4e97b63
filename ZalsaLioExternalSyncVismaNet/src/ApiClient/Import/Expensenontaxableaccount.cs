namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a non-taxable expense account reference given as type, number and description strings.
    /// </summary>
    public class Expensenontaxableaccount {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
