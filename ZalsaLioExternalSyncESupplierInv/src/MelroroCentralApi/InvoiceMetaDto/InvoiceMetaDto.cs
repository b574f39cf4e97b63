/*
 * Wraps the Peppol IDs that GetNewInvoicesMeta turns into repeated peppolIds query parameters.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDto
{
    public class InvoiceMetaDto : IInvoiceMetaDto
    {
        public InvoiceMetaDto(string[] ids)
        {
            PeppolIds = ids;
        }
        public IEnumerable<string> PeppolIds { get; set; }
    }
}
