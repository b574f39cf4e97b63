/*
 * Declares supplier import: a model of identity, payment, contact and address strings with a
 * nullable company, an OcrSupplier int?, a plain bool Inactive and a nullable Guid. The service's
 * Import returns a bool, and its DeleteAll takes a company id.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedSupplier;

public interface IImportedSupplierModel
{
    int? Company { get; }
    string OrganizationNumber { get; }
    string BankGiro { get; }
    string PostGiro { get; }
    string Telephone { get; }
    string Telephone2 { get; }
    string Number { get; }
    string Name { get; }
    string OurCustomerNumber { get; }
    string MailingAddress { get; }
    string ZipCode { get; }
    string City { get; }
    string CodeOfTermsPayment { get; }
    int? OcrSupplier { get; }
    string Document { get; }
    string MailingAddress2 { get; }
    string Web { get; }
    string Email { get; }
    string DefaultAccountingAccount { get; }
    string TermsOfPayment { get; }
    bool Inactive { get; }
    Guid? GuidId { get; }
}

public interface IImportedSupplierService
{
    bool Import(IImportedSupplierModel model);
    void DeleteAll(int companyId);
}
