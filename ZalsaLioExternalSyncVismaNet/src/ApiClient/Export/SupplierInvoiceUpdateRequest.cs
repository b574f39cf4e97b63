/*
 * Update body for a supplier invoice that carries only tax detail lines, each with a tax id and a
 * VAT amount as a nullable Value<decimal>.
 */
using System.Collections.Generic;


namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class SupplierInvoiceUpdateRequest
    {
        public List<TaxDetailLine> taxDetailLines { get; set; }
    }

    public class TaxDetailLine
    {
        public Value<string>? taxId { get; set; }

        public Value<decimal>? vatAmount { get; set; }
    }
}
