/*
 * Declares invoice import. The model has three nullable project ints plus a Project string, and
 * nullable company, document number and amounts. DueDate is a string, while the other dates are
 * DateTime?. The service also checks for and saves a file by company id and document number as raw
 * bytes.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedInvoice;

public interface IImportedInvoiceModel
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
    string DueDate { get; }
    int? Canceled { get; }
    Guid? Guid { get; }
}

public interface IImportedInvoiceService
{
    void Import(IImportedInvoiceModel model);
    void DeleteAll(int companyId);
    bool FileExists(int companyId, int documentNo);
    void SaveFile(int companyId, int documentNo, byte[] bytes);
}
