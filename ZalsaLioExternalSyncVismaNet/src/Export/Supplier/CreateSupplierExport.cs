/*
 * Creates a new supplier in Visma.net from an export model. AppliesTo accepts only supplier models
 * that are not updates. Execute wraps the sync config in ExportConfig and builds an API client
 * from it. It then turns the model's XML data into a SupplierRequest through the
 * CreateSupplierRequest extension, posts it to v1/supplier and waits for the task. The request
 * sent and the string returned are kept together in a CreatedSupplier.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;

namespace ZalsaLio.ExternalSync.VismaNet.Export.Supplier
{
    public class CreateSupplierExport : BaseExport
    {
        protected override int ExternalSyncType => (int) ZalsaLio.Core.Types.Enums.ExternalSyncType.VismaNetExport;

        public CreateSupplierExport()
        {
        }

        public override bool AppliesTo(IExternalSyncModelResult model)
        {
            return model.ObjectType == ExternalSyncObjectType.Supplier && !model.IsUpdate();
        }

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig,
            IExternalSyncModelResult externalSync)
        {
            var config = new ExportConfig(externalSyncConfig);
            var client = new VismaNetApiClient(config);
            var endpoint = new Endpoint(config.Url, "v1/supplier");
            
            var supplierRequest = externalSync.CreateSupplierRequest(config);
            // Blocks on the task through Result, so a failed post surfaces here as an exception
            // wrapped by the task and no CreatedSupplier is built.
            var result = client.Post(endpoint, supplierRequest).Result;

            return new CreatedSupplier(supplierRequest, result);
        }
    }

    public static class ExternalSyncExtension
    {
        public static SupplierRequest CreateSupplierRequest(this IExternalSyncModelResult model, ExportConfig exportConfig)
        {
            // A model whose XML has no root element throws instead of posting an empty supplier.
            var data = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

            // Starts empty and gets at most two entries below, so a supplier with neither value
            // present and configured is sent with an empty array.
            var supplierPaymentMethodDetails = new System.Collections.Generic.List<Supplierpaymentmethoddetail>()
            {
            };
            
            var str_bgiro = data.Element("str_bgiro")?.Value;
            var str_pgiro = data.Element("str_pgiro")?.Value;
            
            // A detail is added only when the model has a value and a description is configured
            // for it. Each access to PaymentMethodConfiguration builds a new instance from
            // Parameter9, so the configuration is parsed again on every check.
            if (!string.IsNullOrEmpty(str_bgiro) && !string.IsNullOrEmpty(exportConfig.PaymentMethodConfiguration.Bankgiro))
            {
                supplierPaymentMethodDetails.Add(new Supplierpaymentmethoddetail
                {
                    paymentMethodDetailDescription = exportConfig.PaymentMethodConfiguration.Bankgiro,
                    paymentMethodDetailValue = new Value<string>(str_bgiro)
                });
            }

            if (!string.IsNullOrEmpty(str_pgiro) && !string.IsNullOrEmpty(exportConfig.PaymentMethodConfiguration.Postgiro))
            {
                supplierPaymentMethodDetails.Add(new Supplierpaymentmethoddetail
                {
                    paymentMethodDetailDescription = exportConfig.PaymentMethodConfiguration.Postgiro,
                    paymentMethodDetailValue = new Value<string>(str_pgiro)
                });
            }
            
            
            // Each field reads a child element by name. A missing element yields null, which is
            // still wrapped in a Value instead of the field being left out.
            return new SupplierRequest
            {
                number = new Value<string>(data.Element("str_number")?.Value),
                corporateId = new Value<string>(data.Element("str_organisation_number")?.Value),
                name = new Value<string>(data.Element("str_name")?.Value),
                mainAddress = new Value<Address>(new Address
                {
                    AddressLine1 = new Value<string>(data.Element("str_mailing_address")?.Value),
                    AddressLine2 = new Value<string>(data.Element("str_mailing_address2")?.Value),
                    PostalCode = new Value<string>(data.Element("str_zipcode")?.Value),
                    City = new Value<string>(data.Element("str_city")?.Value)
                }),
                mainContact = new Value<Contact>(new Contact()
                {
                    Phone1 = new Value<string>(data.Element("str_telephone")?.Value),
                    Phone2 = new Value<string>(data.Element("str_telephone2")?.Value),
                    Email = new Value<string>(data.Element("str_email")?.Value)
                }),
                supplierPaymentMethodDetails = supplierPaymentMethodDetails.ToArray()
            };
        }
    }
}
