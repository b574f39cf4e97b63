/*
 * Pairs an Ssn with a whole-number Amount for an invoice draft.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

public class CustomerInvoiceDraftSalesDocumentRotRutReductionPersonExport
{
    public string? Ssn { get; set; }
    public int Amount { get; set; }
}
