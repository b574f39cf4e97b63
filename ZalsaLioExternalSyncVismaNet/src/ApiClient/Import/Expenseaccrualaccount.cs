namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an accrual account reference given as type, number and description strings.
    /// </summary>
    public class Expenseaccrualaccount {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
