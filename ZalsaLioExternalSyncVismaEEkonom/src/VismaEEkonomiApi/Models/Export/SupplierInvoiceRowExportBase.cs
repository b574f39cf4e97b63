/*
 * Holds the account name, first cost centre and project id shared by export rows and result rows.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public abstract class SupplierInvoiceRowExportBase
    {
        public string AccountName { get; set; }
        public string CostCenterItemId1 { get; set; }
        public string ProjectId { get; set; }
    }
}
