/*
 * Maps one supplier record from the remote API onto the imported-supplier model, with the company
 * taken from the config and each other value passed through from the supplier, or fixed at null
 * where the source has none.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.Suppliers
{
    internal class ImportSuppliersModel : IImportedSupplierModel
    {
        private readonly ImportSuppliersConfig _config;
        private readonly Supplier _supplier;

        public ImportSuppliersModel(ImportSuppliersConfig config, Supplier supplier)
        {
            _config = config;
            _supplier = supplier;
        }

        /// <summary>
        /// Reading Company goes through the config's CompanyId, which throws when the stored
        /// company is null.
        /// </summary>
        public int? Company => _config.CompanyId;
        public string OrganizationNumber => _supplier.OrganisationNumber;
        public string BankGiro => _supplier.Bankgiro;
        /// <summary>
        /// PostGiro takes the supplier's Plusgiro value.
        /// </summary>
        public string PostGiro => _supplier.Plusgiro;
        public string Telephone => _supplier.Telephone;
        public string Telephone2 => null;
        public string Number => _supplier.Number;
        public string Name => _supplier.Name;
        public string OurCustomerNumber => _supplier.OurCustomerNumber;
        public string MailingAddress => _supplier.MailingAddress;
        public string ZipCode => _supplier.ZipCode;
        public string City => _supplier.City;
        public string CodeOfTermsPayment => _supplier.CodeOfTermsOfPayment;
        public int? OcrSupplier => null;
        public string Document => null;
        public string MailingAddress2 => _supplier.MailingAddress2;
        public string Web => _supplier.Web;
        public string Email => _supplier.Email;
        /// <summary>
        /// The default accounting account comes from the supplier's PreAccount field.
        /// </summary>
        public string DefaultAccountingAccount => _supplier.PreAccount;
        public string TermsOfPayment => _supplier.TermsOfPayment;
        public bool Inactive => _supplier.Inactive;
        public Guid? GuidId => _supplier.Guid;
    }
}
