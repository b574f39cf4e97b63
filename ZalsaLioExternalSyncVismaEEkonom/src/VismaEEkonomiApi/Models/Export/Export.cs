/*
 * Holds the shape of an allocation-period record for export. A header carries source references,
 * cost-center slots, project, accounts and amount, and a list of rows. Each row points back to its
 * header through AllocationPeriodId. The types only hold data; nothing here checks that the rows
 * agree with the header.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class AllocationperiodExportResult
    {
        public string Id { get; set; }
        public string SupplierInvoiceId { get; set; }
        public int? SupplierInvoiceRow { get; set; }
        public string ManualVoucherId { get; set; }
        public int? ManualVoucherRow { get; set; }
        public int? AllocationPeriodSourceType { get; set; }
        public int? Status { get; set; }
        public string CostCenterItemId1 { get; set; }
        public string CostCenterItemId2 { get; set; }
        public string CostCenterItemId3 { get; set; }
        public string ProjectId { get; set; }
        public System.DateTime? BookkeepingDate { get; set; }
        public System.DateTime? CreatedUtc { get; set; }
        public List<AllocationPeriodRowExportResult> Rows { get; set; }
        public int? DebitAccountNumber { get; set; }
        public int? CreditAccountNumber { get; set; }
        public decimal? Amount { get; set; }

        public AllocationperiodExportResult()
        {
            // Rows starts as an empty list, so callers can add rows without a null check. It is
            // null only if something later assigns null.
            Rows = new List<AllocationPeriodRowExportResult>();
        }
    }

    public class AllocationPeriodRowExportResult
    {
        public int AccountNumber { get; set; }
        public decimal Amount { get; set; }
        public int DebitCredit { get; set; }
        public string Id { get; set; }
        public string AllocationPeriodId { get; set; }
        public decimal? Quantity { get; set; }
        public decimal? Weight { get; set; }
    }
}
