namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a sub-account reference keyed by id, unlike the account types, which use a number.
    /// </summary>
    public class Expensesubaccount {
        public string id { get; set; }

        public string description { get; set; }
    }
}
