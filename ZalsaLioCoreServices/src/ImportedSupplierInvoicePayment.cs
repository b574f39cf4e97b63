/*
 * Declares a get-only payment row whose property types all admit null. Its service imports one row
 * at a time or deletes all rows for a non-nullable company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;

public interface IImportedSupplierInvoicePaymentModel
{
    int? Company { get; }
    int? DocumentNo { get; }
    decimal? Sum { get; }
    DateTime? PaymentDate { get; }
    int? NoDelete { get; }
    int? RowNum { get; }
    string SubType { get; }
    int? Reference { get; }
    Guid? Guid { get; }
}

public interface IImportedSupplierInvoicePaymentService
{
    void Import(IImportedSupplierInvoicePaymentModel model);
    void DeleteAll(int companyId);
}
