/*
 * Wraps an imported customer model behind the IImportedCustomerDto contract, so code that takes
 * the DTO sees the customer's fields without holding the model type itself. Nothing is copied at
 * construction. Every property forwards to the model on each read, so later changes to the model
 * show through. No property alters or validates the value it passes on.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedCustomer;

namespace ZalsaLio.Services.ImportedCustomer
{
    public class ImportedCustomerDto : IImportedCustomerDto
    {
        /// <summary>
        /// The single source for every property; it is set once in the constructor and never
        /// replaced.
        /// </summary>
        private readonly IImportedCustomerModel _importCustomerModel;

        /// <summary>
        /// No null check is made here, so a null model fails only later, with a
        /// NullReferenceException on the first property read.
        /// </summary>
        public ImportedCustomerDto(IImportedCustomerModel importCustomerModel)
        {
            _importCustomerModel = importCustomerModel;
        }

        /// <summary>
        /// Nullable values such as Company, BuildService, NoDelete and Inactive pass through as the
        /// model gives them; a null stays null and is not turned into zero.
        /// </summary>
        public int? Company
        {
            get { return _importCustomerModel.Company; }
        }

        public string No
        {
            get { return _importCustomerModel.No; }
        }

        public string CorporateNo
        {
            get { return _importCustomerModel.CorporateNo; }
        }

        public string Assigner
        {
            get { return _importCustomerModel.Assigner; }
        }

        /// <summary>
        /// Each string property, InvoiceName included, returns the model's value as is, so a null
        /// or empty model value reaches the caller as null or empty.
        /// </summary>
        public string InvoiceName
        {
            get { return _importCustomerModel.InvoiceName; }
        }

        public string InvoiceAddress1
        {
            get { return _importCustomerModel.InvoiceAddress1; }
        }

        public string InvoiceAddress2
        {
            get { return _importCustomerModel.InvoiceAddress2; }
        }

        public string InvoicePostcode
        {
            get { return _importCustomerModel.InvoicePostcode; }
        }

        public string InvoiceCity
        {
            get { return _importCustomerModel.InvoiceCity; }
        }

        public string InvoicePhone
        {
            get { return _importCustomerModel.InvoicePhone; }
        }

        public string PriceList
        {
            get { return _importCustomerModel.PriceList; }
        }

        public string InvoiceMobile
        {
            get { return _importCustomerModel.InvoiceMobile; }
        }

        public string InvoiceFax
        {
            get { return _importCustomerModel.InvoiceFax; }
        }
        
        public string InvoiceEmail
        {
            get { return _importCustomerModel.InvoiceEmail; }
        }

        public string Comment
        {
            get { return _importCustomerModel.Comment; }
        }

        public int? BuildService
        {
            get { return _importCustomerModel.BuildService; }
        }

        public string DiscountAgreement
        {
            get { return _importCustomerModel.DiscountAgreement; }
        }

        public int? NoDelete
        {
            get { return _importCustomerModel.NoDelete; }
        }

        /// <summary>
        /// Exposes the model's PaymentTerm property under the name PaymentCondition; this is the
        /// only property here whose name differs from the model member it reads.
        /// </summary>
        public string PaymentCondition
        {
            get { return _importCustomerModel.PaymentTerm; }
        }

        public string VatNo
        {
            get { return _importCustomerModel.VatNo; }
        }

        public int? EinvoiceEnabled
        {
            get { return _importCustomerModel.EinvoiceEnabled; }
        }

        public int? Inactive
        {
            get { return _importCustomerModel.Inactive; }
        }

        /// <summary>
        /// The identifier stays nullable, so a null from the model is passed on as null rather than
        /// becoming Guid.Empty.
        /// </summary>
        public Guid? GuidId
        {
            get { return _importCustomerModel.GuidId; }
        }

        public string ElectronicReference
        {
            get { return _importCustomerModel.ElectronicReference; }
        }

        public int? Project0
        {
            get { return _importCustomerModel.Project0; }
        }

        public int? Project1
        {
            get { return _importCustomerModel.Project1; }
        }

        public int? Project2
        {
            get { return _importCustomerModel.Project2; }
        }

        public string CustomerCategory
        {
            get { return _importCustomerModel.CustomerCategory; }
        }

        public int? PrintOptionInvoice
        {
            get { return _importCustomerModel.PrintOptionInvoice; }
        }

        public string CustomerNotes
        {
            get { return _importCustomerModel.CustomerNotes; }
        }

        public string BookkeepingTemplate
        {
            get { return _importCustomerModel.BookkeepingTemplate; }
        }

        public int? PrivateCustomerFlag
        {
            get { return _importCustomerModel.PrivateCustomerFlag; }
        }

        public string EdiGlnNumber
        {
            get { return _importCustomerModel.EdiGlnNumber; }
        }

        public int? ManualExport
        {
            get { return _importCustomerModel.ManualExport; }
        }

        /// <summary>
        /// AdministrationFee is the only decimal value on this DTO and is passed on without
        /// rounding.
        /// </summary>
        public decimal? AdministrationFee
        {
            get { return _importCustomerModel.AdministrationFee; }
        }

        /// <summary>
        /// The two tax reduction strings, like every other string here, reach the caller uncut;
        /// unlike ImportedInvoiceDto and ImportedProjectDto, this DTO applies no Truncate.
        /// </summary>
        public string TaxReductionDescriptionOrProperty
        {
            get { return _importCustomerModel.TaxReductionDescriptionOrProperty; }
        }

        public string TaxReductionHousingCooperativeIdentityNumber
        {
            get { return _importCustomerModel.TaxReductionHousingCooperativeIdentityNumber; }
        }
    }
}
