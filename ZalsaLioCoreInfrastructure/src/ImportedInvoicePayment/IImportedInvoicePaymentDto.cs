/*
 * One payment against an invoice document number in a company. It holds the sum, date and row
 * number, and a reference given as a nullable int.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedInvoicePayment
{
    public interface IImportedInvoicePaymentDto
    {
        int? Company { get; }
        int? DocumentNo { get; }
        decimal? Sum { get; }
        DateTime? PaymentDate { get; }
        int? NoDelete { get; }
        int? RowNum { get; }
        int? Reference { get; }
        Guid? Guid { get; }
    }
}
