/*
 * Exports a new customer from a sync item to Business Central and records the created customer
 * locally. CreateCustomerExport handles customer sync items that are not updates: Execute maps the
 * item's XML into a CustomerRequest, POSTs it to customersImport, blocks until the reply arrives,
 * then passes the reply to the imported customer service through ImportedCustomerModel. The same
 * request and reply are wrapped in CreatedCustomer and returned to the caller. An error from
 * mapping or from the HTTP call stops the export before anything is imported.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Customers
{
    /// <summary>
    /// Adapts a CustomerResponse to IImportedCustomerModel: fields BC returns are passed through,
    /// fields it does not return are null, and NoDelete, Inactive and ManualExport are fixed at 0.
    /// </summary>
    public class ImportedCustomerModel : IImportedCustomerModel
    {
        private readonly ExternalSyncConfig _config;
        private readonly CustomerResponse _response;

        public ImportedCustomerModel(ExternalSyncConfig config, CustomerResponse response)
        {
            _config = config;
            _response = response;
        }

        /// <summary>
        /// Company comes from the sync configuration, not from the reply.
        /// </summary>
        public int? Company => _config.Company;
        public string No => _response.CustomerNumber;
        public string CorporateNo => _response.CorporateNumber;
        public string Assigner => _response.Assigner;
        public string InvoiceName => null;
        public string InvoiceAddress1 => _response.Address1;
        public string InvoiceAddress2 => _response.Address2;
        public string InvoicePostcode => _response.PostCode;
        public string InvoiceCity => _response.City;
        public string InvoicePhone => _response.Phone;
        public string PriceList => _response.PriceList;
        public string InvoiceMobile => _response.Mobile;
        public string InvoiceFax => null;
        public string InvoiceEmail => _response.Email;
        public string Comment => null;
        public int? BuildService => _response.BuildService;
        public string DiscountAgreement => null;
        public int? NoDelete => 0;
        public string PaymentTerm => null;
        public string VatNo => null;
        public int? EinvoiceEnabled => null;
        public int? Inactive => 0;
        /// <summary>
        /// GuidId passes on the guid from BC's reply.
        /// </summary>
        public Guid? GuidId => _response.Guid;

        public string ElectronicReference => null;
        public int? Project0 => null;
        public int? Project1 => null;
        public int? Project2 => null;
        public string CustomerCategory => null;
        public int? PrintOptionInvoice => null;
        public string CustomerNotes => null;
        public string BookkeepingTemplate => null;
        public int? PrivateCustomerFlag => _response.PrivateCustomer;
        public string EdiGlnNumber => null;
        public int? ManualExport => 0;
        public decimal? AdministrationFee => null;
        public string TaxReductionDescriptionOrProperty => _response.TaxReductionDescriptionOrProperty;
        public string TaxReductionHousingCooperativeIdentityNumber => _response.TaxReductionHousingCooperativeIdentityNumber;
    }

    /// <summary>
    /// Export result for a created customer, keeping the sent request and the received reply for
    /// DebugData.
    /// </summary>
    public class CreatedCustomer : IExternalSyncExportResult
    {
        private readonly CustomerRequest _sent;
        private readonly CustomerResponse _received;

        public CreatedCustomer(CustomerRequest sent, CustomerResponse received)
        {
            _sent = sent;
            _received = received;
        }

        /// <summary>
        /// Gets the debug data which will be written to ExternalSync API logs. Should contain at least SENT and RECEIVED data.
        /// </summary>
        public string DebugData => "SENT:" + Environment.NewLine + 
                                   Newtonsoft.Json.JsonConvert.SerializeObject(_sent, Newtonsoft.Json.Formatting.Indented) + 
                                   Environment.NewLine + 
                                   Environment.NewLine + 
                                   "RECEIVED:" + Environment.NewLine + 
                                   Newtonsoft.Json.JsonConvert.SerializeObject(_received, Newtonsoft.Json.Formatting.Indented);

        /// <summary>
        /// If the number of entities exported to BC differs from the number of imported objects (usually sales invoices), the read back ID 
        /// tells what object should have its read back fields set with the value this export gives back. For example, Project can give
        /// back a BC ID and store it in a sales lines, hence the read back ID would be the Sales Line ID.
        /// </summary>
        /// <returns>The imported object's ID.</returns>
        public int? ReadBackId => null;
        /// <summary>
        /// No read-back id or guid is returned; only UpdateId carries data back.
        /// </summary>
        public Guid? GuidId => null;
        /// <summary>
        /// UpdateId is the customer number from BC's reply, as the request does not send one.
        /// </summary>
        public string UpdateId => _received.CustomerNumber;
    }
    public class CreateCustomerExport : BaseExport
    {
        private readonly IImportedCustomerService _importedCustomerService;

        public CreateCustomerExport(IImportedCustomerService importedCustomerService)
        {
            _importedCustomerService = importedCustomerService;
        }

        protected override int ExternalSyncType => (int)ExternalSyncExportType.ExportCustomer;

        /// <summary>
        /// Selects customer items that are not updates; when IsUpdate() is true this export does
        /// not apply.
        /// </summary>
        public override bool AppliesTo(IExternalSyncModelResult model)
        {
            return model.ObjectType == ExternalSyncObjectType.Customer && !model.IsUpdate();
        }

        /// <summary>
        /// Steps run in order: map, POST, import locally, return. The local import happens only
        /// after BC accepts the customer, so a failed POST leaves nothing imported.
        /// </summary>
        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
        {
            // A new client for each execution; its authentication is chosen from Parameter4 of the
            // same config.
            var client = new BusinessCentralApiClient(new AuthenticationConfiguration(externalSyncConfig));
            var endpoint = new Endpoint(externalSyncConfig.Parameter1, "customersImport");

            var request = MapNewCustomer(externalSync);
            // .Result blocks the thread until the POST finishes; a failure surfaces as an
            // AggregateException wrapping whatever the POST threw, such as a
            // BusinessCentralApiException.
            var response = client.Post<CustomerRequest, CustomerResponse>(endpoint, request).Result;

            // Import customer
            _importedCustomerService.Import(new ImportedCustomerModel(externalSyncConfig, response));

            // Request and response are kept so DebugData can log both.
            return new CreatedCustomer(request, response);
        }

        /// <summary>
        /// Reads each field from a child element of the item's XML root; a missing element gives
        /// null for strings and 0 for the two integer flags.
        /// </summary>
        private static CustomerRequest MapNewCustomer(IExternalSyncModelResult model)
        {
            // Without a root element there is nothing to map, so the export fails here before any
            // request.
            var root = model.Data.Root ?? throw new Exception("No data to map to a new customer request in IExternalSyncModelResult.");
            // A price list of "1" is sent as null, so BC gets no price list; any other value,
            // including a missing one (null), passes through.
            var strpricelist = root.Element("str_pricelist")?.Value;
            // TryParse leaves 0 when the element is missing or not an integer: "1" gives 1, while
            // "yes" or an absent element gives 0.
            int.TryParse(root.Element("int_private_customer")?.Value, out int privateCustomer);
            int.TryParse(root.Element("int_buildservice")?.Value, out int buildService);

            // CustomerNumber is not set here; BC's reply supplies it.
            return new CustomerRequest()
            {
                CorporateNumber = root.Element("str_corporateno")?.Value,
                Assigner = root.Element("str_assigner")?.Value,
                Address1 = root.Element("str_invoice_address1")?.Value,
                Address2 = root.Element("str_invoice_address2")?.Value,
                PostCode = root.Element("str_invoice_postcode")?.Value,
                City = root.Element("str_invoice_city")?.Value,
                Phone = root.Element("str_invoice_phone")?.Value,
                Email = root.Element("str_invoice_email")?.Value,
                PriceList = strpricelist == "1" ? null : strpricelist,
                Mobile = root.Element("str_invoice_mobile")?.Value,
                PrivateCustomer = privateCustomer,
                TaxReductionDescriptionOrProperty = root.Element("str_tax_reduction_description_or_property")?.Value,
                TaxReductionHousingCooperativeIdentityNumber = root.Element("str_tax_reduction_housing_cooperative_identity_number")?.Value,
                BuildService = buildService
            };
        }
    }
}
