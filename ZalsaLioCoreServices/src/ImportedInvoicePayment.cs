/*
 * Declares payment import. Every value-typed field of a row is nullable: company, document number,
 * sum, date, row number, reference and Guid. The service imports one row or deletes by company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedInvoicePayment;

public interface IImportedInvoicePaymentModel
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

public interface IImportedInvoicePaymentService
{
    void Import(IImportedInvoicePaymentModel model);
    void DeleteAll(int companyId);
}
