/*
 * Data access contract for Briljant. It offers raw SQL against a named database, document-number
 * lookup by sync id, and typed reads of articles, invoices, cancellations and supplier invoices.
 * The invoice reads take an optional starting Regunr.
 */
using System.Collections.Generic;
using System.Data;
using ZalsaLio.ExternalSync.BriljantAsp.Models;

namespace ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

public interface IBriljantAspRepository
{
    IEnumerable<int> GetDocumentNumbers(int externalSyncId);
    DataTable GetDataTable(string database, string sql);

    IEnumerable<BriljantAspArticle> GetArticles();
    IEnumerable<BriljantAspInvoice> GetInvoices(int? fetchFromRegunr = null);
    bool IsCanceled(int documentNo);
    IEnumerable<int> GetCanceledInvoices();
    IEnumerable<BriljantAspSupplierInvoice> GetSupplierInvoices(int? fetchFromRegunr = null);
}
