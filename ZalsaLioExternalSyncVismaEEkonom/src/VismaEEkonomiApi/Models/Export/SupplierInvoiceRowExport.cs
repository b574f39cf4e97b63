/*
 * A row to export: an account number with debit and credit amounts, each defaulting to zero when
 * unset.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class SupplierInvoiceRowExport : SupplierInvoiceRowExportBase
    {
        public int AccountNumber { get; set; }
        public decimal DebetAmount { get; set; }
        public decimal CreditAmount { get; set; }
    }
}
