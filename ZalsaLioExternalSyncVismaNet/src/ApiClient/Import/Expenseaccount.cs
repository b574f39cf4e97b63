namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an account reference given by type, number and description; Glaccounts uses it for
    /// expenseAccount.
    /// </summary>
    public class Expenseaccount {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
