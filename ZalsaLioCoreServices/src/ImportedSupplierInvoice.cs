/*
 * Declares the shape of one imported supplier invoice row and a service contract for it. The
 * service imports rows either as a single model or as a sequence of adapters, deletes them per
 * company, and returns local currency settings. Every model property is get-only, and every
 * property type admits null.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.Core.Types.__SupplierInvoice;

namespace ZalsaLio.Core.Services.ImportedSupplierInvoice;

public interface IImportedSupplierInvoiceModel
{
    int? Project0 { get; }
    int? Project1 { get; }
    int? Project2 { get; }
    int? DocumentNo { get; }
    int? CompanyId { get; }
    DateTime? InvoiceDate { get; }
    string SupplierName { get; }
    string SupplierInvoiceType { get; }
    decimal? Sum { get; }
    string SupplierInvoiceNo { get; }
    int? NoDelete { get; }
    string Paid { get; }
    decimal? Total { get; }
    decimal? InvoiceTotal { get; }
    string Project { get; }
    Guid? Guid { get; }
}

public interface IImportedSupplierInvoiceService
{
    void DeleteAll(int companyId);
    void Import(IEnumerable<IImportedSupplierInvoiceAdapter> supplierInvoices);
    void Import(IImportedSupplierInvoiceModel model);
    /// <summary>
    /// keepRows is a sequence of tuples, each holding three nullable job numbers and a nullable
    /// document number. companyId may be null but guid may not, so every call must pass a real Guid
    /// value.
    /// </summary>
    void DeleteOtherRows(int? companyId, Guid guid, IEnumerable<(int? job0, int? job1, int? job2, int? documentNumber)> keepRows);
    SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings();
}
