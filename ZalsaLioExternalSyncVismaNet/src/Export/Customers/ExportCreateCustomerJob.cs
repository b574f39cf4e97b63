/*
 * Maps a customer sync model's XML into a CustomerRequest and posts it to the v1/customer
 * endpoint. ExternalSyncExtension reads each field by element name from the root. It adds the VAT
 * registration id and two attribute lines only when Fjkod support is on. CreateCustomerExport
 * applies to customer models that are not updates and blocks on the POST. It wraps the request and
 * the returned customer number in CreatedCustomer, which exposes that number as UpdateId.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.VismaNet.Export.Customers
{
    public static class ExternalSyncExtension
    {
        /// <summary>
        /// Maps company-form text to attribute codes. Lookups use the default comparer, so they are
        /// exact and case-sensitive, and several forms share one code.
        /// </summary>
        private static readonly Dictionary<string, string> CompanyCodeMap = new Dictionary<string, string>
        {
            { "Försäkringsaktiebolag", "JF42" },
            { "Bankaktiebolag", "JF93" },
            { "Aktiebolag", "JF49" },
            { "Enskild näringsidkare", "JF21" },
            { "Handelsbolag", "JF31" },
            { "Handelsbolag eller kommanditbolag", "JF31" },
            { "Kommanditbolag", "JF31" },
            { "Ekonomisk förening", "JF51" },
            { "Europakooperativ eller gruppering", "JF96" },
            { "Trossamfund", "JF63" },
            { "Ömsesidigit försäkringsbolag", "JF92" },
            { "Sparbank", "JF93" },
            { "Utländsk juridisk person", "JF96" },
            { "Övrig svensk juridisk person", "JF98" },
            { "Juridisk form ej utredd", "JF98" },
            { "Enkelt bolag", "JF21" },
            { "Ideell förening", "JF61" },
            { "Familjestiftelse", "JF72" },
            { "Statlig enhet", "JF81" },
            { "Landsting", "JF84" },
            { "Regional statlig myndighet", "JF81" },
            { "Värdepappersfond", "JF93" },
            { "Bostadsrättsförening", "JF53" },
            { "Fond eller stiftelse", "JF72" },
            { "Hypoteksförening", "JF51" },
            { "Oskiftat dödsbo", "JF98" },
            { "Partrederie", "JF98" },
            { "Europabolag", "JF96" },
            { "Kooperativ hyresrättsförening", "JF54" },
            { "Europakooperativ", "JF96" },
            { "Samfällighet", "JF62" },
            { "Kommun", "JF82" },
            { "Kommunalförbund", "JF83" },
            { "Offentlig korporation eller anstalt", "JF87" },
            { "Understödsförening", "JF51" },
            { "Arbetslöshetskassa", "JF98" },
        };

        public static CustomerRequest CreateCustomerRequest(this IExternalSyncModelResult model, bool enableFjkodSupport = false, string defaultCustomerClass = "")
        {
            // Only a missing root fails. Each absent element yields null through ?.Value and is
            // sent wrapped in Value as null.
            if (model.Data.Root == null)
            {
                throw new Exception("No data to map to a new customer request in IExternalSyncModelResult.");
            }

            var corporateId = model.Data.Root.Element("str_corporateno")?.Value;
            // With support on and corporate id "5561234567", the VAT id becomes "SE556123456701".
            // With support off or an empty id, it wraps null.
            var vatNo = new Value<string>(enableFjkodSupport && !string.IsNullOrEmpty(corporateId) ? $"SE{corporateId}01" : null);
            var customerClass = model.Data.Root.Element("str_customer_class")?.Value;
            // Whitespace counts as missing, so the configured default class is used; that default
            // is itself empty when no argument is supplied.
            if (string.IsNullOrWhiteSpace(customerClass))
            {
                customerClass = defaultCustomerClass;
            }

            // Status is fixed to active and AcceptAutoInvoices to true. The address and contact
            // fields are all read from the str_invoice_ elements.
            return new CustomerRequest
            {
                CorporateId = new Value<string>(model.Data.Root.Element("str_corporateno")?.Value),
                Name = new Value<string>(model.Data.Root.Element("str_assigner")?.Value),
                Status = new Value<string>("active"),
                PriceClassId = HandlePriceClassId(model.Data.Root.Element("str_pricelist")?.Value),
                AcceptAutoInvoices = new Value<bool>(true),
                CustomerClassId = new Value<string>(customerClass),
                MainAddress = new Value<Address>(new Address
                {
                    AddressLine1 = new Value<string>(model.Data.Root.Element("str_invoice_address1")?.Value),
                    AddressLine2 = new Value<string>(model.Data.Root.Element("str_invoice_address2")?.Value),
                    PostalCode = new Value<string>(model.Data.Root.Element("str_invoice_postcode")?.Value),
                    City = new Value<string>(model.Data.Root.Element("str_invoice_city")?.Value)
                }),
                MainContact = new Value<Contact>(new Contact
                {
                    Phone1 = new Value<string>(model.Data.Root.Element("str_invoice_phone")?.Value),
                    Phone2 = new Value<string>(model.Data.Root.Element("str_invoice_mobile")?.Value),
                    Email = new Value<string>(model.Data.Root.Element("str_invoice_email")?.Value)
                }),
                AttributeLines = CreateAttributeLines(model.Data.Root, enableFjkodSupport),
                VatRegistrationId = vatNo
            };
        }

        /// <summary>
        /// Returns null, not an empty array, when Fjkod support is off, so AttributeLines is null
        /// in that case.
        /// </summary>
        private static AttributeLine[] CreateAttributeLines(this XElement element, bool enableFjkodSupport)
        {
            var attributes = new List<AttributeLine>();
            if (enableFjkodSupport)
            {
                attributes.Add(new AttributeLine
                {
                    AttributeId = new Value<string>("JFKOD"),
                    AttributeValue = new Value<string>(TranslateCompanyCodeText(element.Element("str_companycodetext")?.Value))
                });
                // OMVBYGGMOM is "1" only when int_buildservice is exactly "1"; any other text or a
                // missing element gives "0".
                attributes.Add(new AttributeLine
                {
                    AttributeId = new Value<string>("OMVBYGGMOM"),
                    AttributeValue = new Value<string>(element.Element("int_buildservice")?.Value == "1" ? "1" : "0")
                });
            }

            return attributes.Count > 0 ? attributes.ToArray() : null;
        }
        
        private static string TranslateCompanyCodeText(string value)
        {
            // Null or unknown text falls back to JF10. For example, "Aktiebolag" gives JF49, but
            // "aktiebolag" gives JF10 because the match is case-sensitive.
            if (value == null || !CompanyCodeMap.ContainsKey(value))
            {
                return "JF10";
            }
            return CompanyCodeMap[value];
        }

        private static Value<string>? HandlePriceClassId(string priceList)
        {
           // Blank values and VISMADEFAULTPRICELIST in any letter case both give a null price
           // class instead of an id.
           if(string.IsNullOrWhiteSpace(priceList) || priceList.Equals("VISMADEFAULTPRICELIST", StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
           return new Value<string>(priceList);
        }
    }

    public class CreateCustomerExport : BaseExport
    {
        protected override int ExternalSyncType { get; } = 376;
        public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.Customer && !model.IsUpdate();

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
        {
            var exportConfig = new ExportConfig(externalSyncConfig);

            var apiClient = new VismaNetApiClient(exportConfig);

            // Unlike the invoice export, nothing is caught here. The .Result call blocks, and a
            // failed POST surfaces wrapped in an AggregateException.
            var endpoint = new Endpoint(exportConfig.Url, "v1/customer");

            var json = externalSync.CreateCustomerRequest(exportConfig.EnableFjkodSupport, exportConfig.DefaultCustomerClass);
            // The raw response body is taken as the customer number without parsing, so it is kept
            // as text.
            var customerNumber = apiClient.Post(endpoint, json).Result;

            return new CreatedCustomer(json, customerNumber);
        }
    }

    public class CreatedCustomer : IExternalSyncExportResult
    {
        private readonly CustomerRequest _sent;
        private readonly string _customerNumber;

        public CreatedCustomer(CustomerRequest sent, string customerNumber)
        {
            _sent = sent;
            _customerNumber = customerNumber;
        }

        public string DebugData => "SENT:" + Environment.NewLine +
                                   JsonConvert.SerializeObject(_sent, Formatting.Indented) + Environment.NewLine +
                                   Environment.NewLine + "RECEIVED:" + Environment.NewLine +
                                   "Customer number: " + _customerNumber;

        /// <summary>
        /// ReadBackId is always null here; the customer number is reported through UpdateId
        /// instead.
        /// </summary>
        public int? ReadBackId => null;

        public Guid? GuidId => null;

        public string UpdateId => _customerNumber;
    }
}
