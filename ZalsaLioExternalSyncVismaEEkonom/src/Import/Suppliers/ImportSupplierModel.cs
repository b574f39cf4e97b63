/*
 * Adapts one supplier record and its optional terms of payment, as fetched from the Visma eEkonomi
 * API, to the IImportedSupplierModel shape that the supplier import service consumes. Every
 * property reads through to the wrapped record each time it is accessed, so nothing is copied when
 * the object is built. Fields with no counterpart in the source return null.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Suppliers
{
    public class ImportSupplierModel : IImportedSupplierModel
    {
        private readonly SupplierAndTermsofpayment _supplierAndTermsOfPayment;
        private readonly ImportSuppliersConfig _config;


        /// <summary>
        /// Reading Company goes through ImportSuppliersConfig.CompanyId, which throws
        /// NullReferenceException when the sync config has no company.
        /// </summary>
        public int? Company => _config.CompanyId;

        public string OrganizationNumber => _supplierAndTermsOfPayment.Supplier.CorporateIdentityNumber;

        public string BankGiro => _supplierAndTermsOfPayment.Supplier.BankgiroNumber;

        public string PostGiro => _supplierAndTermsOfPayment.Supplier.PlusgiroNumber;

        public string Telephone => _supplierAndTermsOfPayment.Supplier.Telephone;

        public string Telephone2 => _supplierAndTermsOfPayment.Supplier.MobilePhone;

        public string Number => _supplierAndTermsOfPayment.Supplier.SupplierNumber;

        public string Name => _supplierAndTermsOfPayment.Supplier.Name;

        public string OurCustomerNumber => null;//Finns inget motsvarande fält i VE som kopplar till denna

        /// <summary>
        /// UTC timestamps are converted to the local time zone of the running process, and a null
        /// timestamp stays null; Modified below works the same way.
        /// </summary>
        public DateTime? Created => _supplierAndTermsOfPayment.Supplier.CreatedUtc?.ToLocalTime();

        public DateTime? Modified => _supplierAndTermsOfPayment.Supplier.ModifiedUtc?.ToLocalTime();

        public string MailingAddress => _supplierAndTermsOfPayment.Supplier.Address1;

        public string ZipCode => _supplierAndTermsOfPayment.Supplier.PostalCode;

        public string City => _supplierAndTermsOfPayment.Supplier.City;

        /// <summary>
        /// Yields 1 only when the flag is true; false or a missing value gives 0, never null.
        /// </summary>
        public int? OcrSupplier => _supplierAndTermsOfPayment.Supplier.UsesPaymentReferenceNumbers == true ? 1 : 0;


        public string Document => null;//Finns inget motsvarande fält i VE som kopplar till denna

        public string MailingAddress2 => _supplierAndTermsOfPayment.Supplier.Address2;

        public string Web => _supplierAndTermsOfPayment.Supplier.WwwAddress;

        public string Email => _supplierAndTermsOfPayment.Supplier.EmailAddress;

        public string DefaultAccountingAccount => null;

        /// <summary>
        /// True only when IsActive is exactly false.
        /// </summary>
        public bool Inactive => _supplierAndTermsOfPayment.Supplier.IsActive == false;

        /// <summary>
        /// Guid.Parse throws if the supplier Id is null or is not a valid GUID string, so a bad Id
        /// fails only when this property is read.
        /// </summary>
        public Guid? GuidId => Guid.Parse(_supplierAndTermsOfPayment.Supplier.Id);

        /// <summary>
        /// Without terms of payment this gives an empty string rather than null. TermsOfPayment
        /// below does the same and carries the number of days.
        /// </summary>
        public string CodeOfTermsPayment => _supplierAndTermsOfPayment.Termsofpayment?.TermsOfPaymentTypeId.ToString() ?? string.Empty;

        public string TermsOfPayment => _supplierAndTermsOfPayment.Termsofpayment?.NumberOfDays.ToString() ?? string.Empty;

        public ImportSupplierModel(SupplierAndTermsofpayment supplierAndTermsOfPayment, ImportSuppliersConfig config)
        {
            _supplierAndTermsOfPayment = supplierAndTermsOfPayment;
            _config = config;
        }
    }
}
