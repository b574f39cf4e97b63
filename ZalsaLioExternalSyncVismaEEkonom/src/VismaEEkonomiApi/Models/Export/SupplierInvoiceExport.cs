/*
 * A supplier invoice to export: the shared base fields plus editable rows, with Rows starting as
 * an empty list.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class SupplierInvoiceExport : SupplierInvoiceExportBase
    {
        public IList<SupplierInvoiceRowExport> Rows { get; set; }

        public SupplierInvoiceExport()
        {
            Rows = new List<SupplierInvoiceRowExport>();
        }
    }
}
