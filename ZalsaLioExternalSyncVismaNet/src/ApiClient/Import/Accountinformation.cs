/*
 * Groups the account and subaccount references for expense, accrual, inventory, cogs and sales
 * postings, including non-taxable, EU, import and export variants. Each property has its own class
 * with its own shape; Cogsaccount carries type, number and description, while Cogssubaccount
 * carries id and description.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Accountinformation
    {
        public Expenseaccrualaccount expenseAccrualAccount { get; set; }
        public Inventoryaccount inventoryAccount { get; set; }
        public Expenseaccount expenseAccount { get; set; }
        public Cogsaccount cogsAccount { get; set; }
        public Expensenontaxableaccount expenseNonTaxableAccount { get; set; }
        public Expenseeuaccount expenseEuAccount { get; set; }
        public Expenseimportaccount expenseImportAccount { get; set; }
        public Expensesubaccount expenseSubaccount { get; set; }
        public Cogssubaccount cogsSubaccount { get; set; }
        public Salesaccount salesAccount { get; set; }
        public Salesnontaxableaccount salesNonTaxableAccount { get; set; }
        public Saleseuaccount salesEuAccount { get; set; }
        public Salesexportaccount salesExportAccount { get; set; }
        public Salessubaccount salesSubaccount { get; set; }
    }
}
