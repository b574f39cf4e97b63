/*
 * Presents an imported supplier model through IImportedSupplierDto. Each string field passes
 * through the Truncate extension with a fixed limit for that field, and non-string fields pass
 * straight through. Every property reads the wrapped model when it is accessed, so nothing is
 * cached and later changes to the model show up in the DTO.
 */
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using System;

namespace ZalsaLio.Services.ImportedSupplier;

public class ImportedSupplierDto: IImportedSupplierDto
{
    private readonly IImportedSupplierModel _model;

    public ImportedSupplierDto(IImportedSupplierModel model)
    {
        _model = model;
    }

    #region Implementation of IImportedSupplierDto

    public int? Company => _model.Company;
    /// <summary>
    /// Limits differ per field, for example 14 for OrganizationNumber, 50 for Name and 255 for both
    /// telephone fields.
    /// </summary>
    public string OrganizationNumber => _model.OrganizationNumber.Truncate(14);
    public string BankGiro => _model.BankGiro.Truncate(34);
    public string PostGiro => _model.PostGiro.Truncate(13);
    public string Telephone => _model.Telephone.Truncate(255);
    public string Telephone2 => _model.Telephone2.Truncate(255);
    public string Number => _model.Number.Truncate(16);
    public string Name => _model.Name.Truncate(50);
    public string OurCustomerNumber => _model.OurCustomerNumber.Truncate(20);
    public string MailingAddress => _model.MailingAddress.Truncate(35);
    public string ZipCode => _model.ZipCode.Truncate(12);
    public string City => _model.City.Truncate(24);
    public string CodeOfTermsPayment => _model.CodeOfTermsPayment.Truncate(8);
    public int? OcrSupplier => _model.OcrSupplier;
    public string Document => _model.Document.Truncate(160);
    public string MailingAddress2 => _model.MailingAddress2.Truncate(35);
    public string Web => _model.Web.Truncate(160);
    public string Email => _model.Email.Truncate(70);
    /// <summary>
    /// The DTO member PreAcct is read from the model's DefaultAccountingAccount and limited to 6.
    /// </summary>
    public string PreAcct => _model.DefaultAccountingAccount.Truncate(6);
    public string TermsOfPayment => _model.TermsOfPayment.Truncate(50);
    public bool Inactive => _model.Inactive;
    public Guid? GuidId => _model.GuidId;

    #endregion
}
