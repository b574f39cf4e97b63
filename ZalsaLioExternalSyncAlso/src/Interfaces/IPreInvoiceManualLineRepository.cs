/*
 * Declares adding and listing manual pre-invoice line rows, as PreInvoiceManualLineRepository
 * implements them.
 */
using System.Collections.Generic;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface IPreInvoiceManualLineRepository
    {
        PreInvoiceLineManual Add(PreInvoiceLineManual obj);
        IEnumerable<PreInvoiceLineManual> ListAll();
    }
}
