namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an import expense account reference given as type, number and description strings.
    /// </summary>
    public class Expenseimportaccount {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
