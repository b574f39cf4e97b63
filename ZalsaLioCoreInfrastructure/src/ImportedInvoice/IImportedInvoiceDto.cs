/*
 * One invoice to import, keyed by company and document number. It carries the customer, the type,
 * the sums, the paid and cancel markers and project references.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedInvoice
{
    public interface IImportedInvoiceDto
    {
        int? Project0 { get; }
        int? Project1 { get; }
        int? Project2 { get; }
        string Project { get; }
        int? DocumentNo { get; }
        int? CompanyId { get; }
        DateTime? InvoiceDate { get; }
        string CustomerName { get; }
        string InvoiceType { get; }
        decimal? Sum { get; }
        int? NoDelete { get; }
        DateTime? Paid { get; }
        decimal? Total { get; }
        decimal? InvoiceTotal { get; }
        /// <summary>
        /// DueDate is a string, while InvoiceDate and Paid are nullable DateTime values.
        /// </summary>
        string DueDate { get; }
        int? Canceled { get; }
        Guid? Guid { get; }
    }
}
