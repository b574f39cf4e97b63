/*
 * Shapes a customer invoice draft for export: customer, references, flags and a list of rows. The
 * constructor sets Rows to an empty list, so rows can be added at once. InvoiceDate is a string
 * here, and the derived result hides it with a DateTime?.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

public class CustomerInvoiceDraftExport
{
    public string? CustomerId { get; set; }
    public int RotReducedInvoicingType { get; set; }
    public bool EuThirdParty { get; set; }
    public List<CustomerInvoiceDraftRowExport> Rows { get; set; }
    public string? YourReference { get; set; }
    public string? OurReference { get; set; }
    public string? BuyersOrderReference { get; set; }
    public string? InvoiceCustomerName { get; set; }
    public bool ReverseChargeOnConstructionServices { get; set; }
    public bool IncludesVat { get; set; }
    public string? InvoiceDate { get; set; }

    public CustomerInvoiceDraftExport()
    {
        Rows = new List<CustomerInvoiceDraftRowExport>();
    }
}
