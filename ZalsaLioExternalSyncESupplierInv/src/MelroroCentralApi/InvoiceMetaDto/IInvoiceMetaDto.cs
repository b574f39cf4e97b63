/*
 * Metadata query input, carrying only a sequence of Peppol id strings.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDto
{
    public interface IInvoiceMetaDto
    {
        IEnumerable<string> PeppolIds { get; }
    }
}
