namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Groups general ledger account references for supplier and expense postings. The expense
    /// account kinds each have their own class but share the type, number and description shape,
    /// while the expense sub-account uses an id and a description instead. Properties left out of
    /// the JSON stay null.
    /// </summary>
    public class Glaccounts {
        public Supplieraccount supplierAccount { get; set; }
        public Expenseaccount expenseAccount { get; set; }
        public Expenseaccountnontax expenseAccountNonTax { get; set; }
        public Expenseeuaccount expenseEUAccount { get; set; }
        public Expenseaccountimport expenseAccountImport { get; set; }
        public Expensesubaccount expenseSubaccount { get; set; }
    }
}
