/*
 * Describes one invoice draft row: a text or article line with quantity, unit price, discount,
 * project and first cost centre. The numeric members default to zero when unset.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

public class CustomerInvoiceDraftRowExport
{
    public bool IsTextRow { get; set; }
    public bool ReversedConstructionServicesVatFree { get; set; }
    public string? Text { get; set; }
    public decimal Quantity { get; set; }
    public decimal UnitPrice { get; set; }
    public string? ArticleId { get; set; }
    public string? ProjectId { get; set; }
    public decimal DiscountPercentage { get; set; }
    public string? CostCenterItemId1 { get; set; }
}
