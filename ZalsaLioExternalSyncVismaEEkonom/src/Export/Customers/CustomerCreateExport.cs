/*
 * Builds a new customer in Visma eEkonomi from a customer XML document and wraps what the
 * repository returns as the export result. Named child elements of the document root fill a
 * CustomerExport. A VAT number is derived only for reverse-charge construction customers. A
 * property reference and type are set only when a tax reduction property designation is present.
 * The customer number is replaced by the GUID the imported customer service holds for it in the
 * configured company.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Customers;

public class CustomerCreateExport : IVismaEEkonomiExportProvider
{
    /// <summary>
    /// Property type codes written to PropertyType. 1 is used when a housing cooperative identity
    /// number is present, 2 when it is blank.
    /// </summary>
    private const int PropertyTypeApartment = 1;
    private const int PropertyTypeProperty = 2;
    /// <summary>
    /// Longest property reference kept after trimming; longer designations are cut to this length.
    /// </summary>
    private const int PropertyReferenceMaxLength = 40;

    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedCustomerService _importedCustomerService;
    private readonly int _companyId;

    public CustomerCreateExport(IVismaEEkonomiRepository vismaEEkonomiRepository,
        IImportedCustomerService importedCustomerService,
        ExportSyncConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;

        _importedCustomerService = importedCustomerService;
        _companyId = config.CompanyId;
    }
    public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
    {
        // A document without a root element fails before any repository call is made.
        var element = model.Data.Root ?? throw new NullReferenceException("Root of XDocument is null.");

        var customerModel = new CustomerExport
        {
            InvoiceCity = element.Element("str_invoice_city")?.Value,
            InvoicePostalCode = element.Element("str_invoice_postcode")?.Value,
            Name = element.Element("str_assigner")?.Value,
            TermsOfPaymentId = _vismaEEkonomiRepository.GetTermsOfPayments(30)?.Single().Id,
            IsPrivatePerson = element.Element("int_private_customer")?.Value == "1",
            IsActive = true,
            CorporateIdentityNumber = element.Element("str_corporateno")?.Value,
            InvoiceAddress1 = element.Element("str_invoice_address1")?.Value,
            InvoiceAddress2 = element.Element("str_invoice_address2")?.Value,
            Telephone = element.Element("str_invoice_phone")?.Value,
            MobilePhone = element.Element("str_invoice_mobile")?.Value,
            EmailAddress = element.Element("str_invoice_email")?.Value,
            Note = element.Element("str_comment")?.Value,
            EdiGlnNumber = element.Element("str_einvoice_id")?.Value,
            ReverseChargeOnConstructionServices = element.Element("int_buildservice")?.Value == "1"
        };

        var corporateIdentityNumber = element.Element("str_corporateno")?.Value;
        if (!string.IsNullOrWhiteSpace(corporateIdentityNumber))
        {
            // The flag is nullable, so null counts as false and no VAT number is set.
            if (customerModel.ReverseChargeOnConstructionServices.GetValueOrDefault())
            {
                // Example: corporate number 5560001111 gives SE556000111101.
                customerModel.VatNumber = "SE" + corporateIdentityNumber + "01";
            }
        }

        var privateCustomerPropertyDesignation = element.Element("str_tax_reduction_description_or_property")?.Value;
        if (!string.IsNullOrWhiteSpace(privateCustomerPropertyDesignation))
        {
            var privateCustomerIndetityNumber =
                element.Element("str_tax_reduction_housing_cooperative_identity_number")?.Value;

            customerModel.PropertyReference = privateCustomerPropertyDesignation.Trim().Truncate(PropertyReferenceMaxLength);
            // Example: designation "  Villa 12  " with a blank cooperative number gives reference
            // "Villa 12" and type 2.
            customerModel.PropertyType = string.IsNullOrWhiteSpace(privateCustomerIndetityNumber)
                ? PropertyTypeProperty
                : PropertyTypeApartment;
        }

        var customerNumber = element.Element("str_no")?.Value;
        // A blank number leaves CustomerNumber unset; a missing GUID leaves it null through the
        // null-conditional.
        if (!string.IsNullOrWhiteSpace(customerNumber))
            customerModel.CustomerNumber = _importedCustomerService
                .GetGuidId(new CustomerGuidIdModel(_companyId, customerNumber))?.ToString();

        // The repository's returned customer, not customerModel, becomes the result, so UpdateId
        // reflects what the API sent back.
        return new CustomerExportResult(_vismaEEkonomiRepository.CreateCustomer(customerModel));
    }
}
