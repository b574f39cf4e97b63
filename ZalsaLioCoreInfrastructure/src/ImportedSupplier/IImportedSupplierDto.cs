using System;

namespace ZalsaLio.Core.Infrastructure.ImportedSupplier
{
    /// <summary>
    /// Defines the properties and methods of the ImportedSupplierDto.
    /// </summary>
    public interface IImportedSupplierDto
    {
        /// <summary>
        /// ImportedSupplier CompanyId
        /// </summary>
        Nullable<int> Company { get; }

        /// <summary>
        /// ImportedSupplier OrganizationNumber
        /// </summary>
        string OrganizationNumber { get; }

        /// <summary>
        /// ImportedSupplier BankGiro
        /// </summary>
        string BankGiro { get; }

        /// <summary>
        /// ImportedSupplier PostGiro
        /// </summary>
        string PostGiro { get; }

        /// <summary>
        /// ImportedSupplier Telephone
        /// </summary>
        string Telephone { get; }

        /// <summary>
        /// ImportedSupplier Telephone2
        /// </summary>
        string Telephone2 { get; }

        /// <summary>
        /// ImportedSupplier Number
        /// </summary>
        string Number { get; }

        /// <summary>
        /// ImportedSupplier Name
        /// </summary>
        string Name { get; }

        /// <summary>
        /// ImportedSupplier OurCustomerNumber
        /// </summary>
        string OurCustomerNumber { get; }

        /// <summary>
        /// ImportedSupplier MailingAddress
        /// </summary>
        string MailingAddress { get; }

        /// <summary>
        /// ImportedSupplier ZipCode
        /// </summary>
        string ZipCode { get; }

        /// <summary>
        /// ImportedSupplier City
        /// </summary>
        string City { get; }

        /// <summary>
        /// ImportedSupplier CodeOfTermsPayment
        /// </summary>
        string CodeOfTermsPayment { get; }

        /// <summary>
        /// ImportedSupplier OcrSupplier
        /// </summary>
        Nullable<int> OcrSupplier { get; }

        /// <summary>
        /// ImportedSupplier Document
        /// </summary>
        string Document { get; }

        /// <summary>
        /// ImportedSupplier MailingAddress2
        /// </summary>
        string MailingAddress2 { get; }


        /// <summary>
        /// ImportedSupplier Web
        /// </summary>
        string Web { get; }

        /// <summary>
        /// ImportedSupplier Email
        /// </summary>
        string Email { get; }

        /// <summary>
        /// ImportedSupplier PreAcct
        /// </summary>
        string PreAcct { get; }

        /// <summary>
        /// ImportedSupplier TermsOfPayment
        /// </summary>
        string TermsOfPayment { get; }

        /// <summary>
        /// ImportedSupplier Inactive
        /// </summary>
        bool Inactive { get; }

        /// <summary>
        ///  ImportedSupplier Guid
        /// </summary>
        Nullable<Guid> GuidId { get; }
    }
}
