/*
 * Declares a voucher row model and a service contract for it. The model holds nullable numbers and
 * strings, with Date and YearId carried as text. The service has two methods that each import one
 * row from the same model type, plus two delete methods that take a company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedVoucher;

public interface IImportedVoucherModel
{
    int? DocumentNumber { get; }
    string Type { get; }
    int? Company { get; }
    string Date { get; }
    string Info { get; }
    decimal? Sum { get; }
    int? Project0 { get; }
    int? Project1 { get; }
    int? Project2 { get; }
    string YearId { get; }
    int? VerificationNumber { get; }
    int? Row { get; }
    string AccountNumber { get; }
    int? Deleted { get; }
    string Project { get; }
    Guid? Guid { get; }
    string Dim3 { get; }
    string Dim4 { get; }
    string Dim5 { get; }
    string Dim6 { get; }
    string Dim7 { get; }
    string SerialNumber { get; }
    string ReferenceType { get; }
    decimal? Debit { get; }
    decimal? Credit { get; }
}

public interface IImportedVoucherService
{
    void Import(IImportedVoucherModel model);
    void ImportAll(IImportedVoucherModel model);
    void DeleteAll(int companyId);
    void DeleteAllRaw(int companyId);
}
