/*
 * Builds a sales invoice from a new (non-update) invoice sync model and posts it to the
 * salesInvoicesImport endpoint of the Business Central company named in config Parameter1. Execute
 * creates the API client, maps the model's XML root into an InvoiceRequest, posts it, and wraps
 * the request and the response in a CreatedInvoice. If any of these steps throws, the concatenated
 * exception messages are stored as the export error of the pre-invoice whose id is the model's
 * WriteBackId. The exception is then rethrown, wrapped. The same WriteBackId is sent in the
 * request as PreInvoiceId, which ties the created invoice back to its pre-invoice.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Invoice;

public class CreateInvoiceExport : BaseExport
{
    private readonly IPreInvoiceService _preInvoiceService;
    private readonly ISupplierInvoiceService _supplierInvoiceService;

    public CreateInvoiceExport(IPreInvoiceService preInvoiceService,
                                ISupplierInvoiceService supplierInvoiceService,
                                IAttachmentService attachmentService)
    {
        _preInvoiceService = preInvoiceService;
        _supplierInvoiceService = supplierInvoiceService;
    }

    /// <summary>
    /// Sync type id reported for this export; the project and supplier invoice exports here report
    /// the same value.
    /// </summary>
    protected override int ExternalSyncType { get { return (int)ExternalSyncTypes.BusinessCentral2; } }

    /// <summary>
    /// Only new invoices are handled here; invoice models flagged as updates are left to other
    /// exports.
    /// </summary>
    public override bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType.Invoice && !model.IsUpdate();
    }

    public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
    {
        // Parameter1 holds the company code, which becomes the first part of the endpoint.
        string companyCode = externalSyncConfig.Parameter1;
        // The try also covers client construction and mapping, so a model with no XML root is
        // recorded as an export error too.
        try
        {
            var client = new BusinessCentralApiClient(new AuthenticationConfiguration(externalSyncConfig));
            var endpoint = new Endpoint(companyCode, "salesInvoicesImport");

            var invoice = MapToInvoice(externalSync);
            var result = client.Post<InvoiceRequest, InvoiceResponse>(endpoint, invoice);

            return new CreatedInvoice(invoice, result.Result);
        }
        catch (Exception ex)
        {
            var exceptionMessage = ex.ConcatenateMessages();
            // WriteBackId is read as the numeric pre-invoice id, the same value mapped into
            // PreInvoiceId.
            int preInvoiceId = int.Parse(externalSync.WriteBackId);
            _preInvoiceService.SetExportError(preInvoiceId, exceptionMessage);

            // The original exception stays available as the inner exception.
            throw new Exception("CreateInvoiceExport failed.", ex);
        }
    }

    /// <summary>
    /// Counts only direct children of the root. For example, two
    /// int_supplierinvoice_included_documentno elements and one int_attachment give 3.
    /// </summary>
    private static int GetAttachmentCount(XElement element)
    {
        return element.Elements("int_supplierinvoice_included_documentno").Count() + element.Elements("int_attachment").Count();
    }

    private static InvoiceRequest MapToInvoice(IExternalSyncModelResult model)
    {
        // A document without a root element cannot be mapped, so this throws before any request is
        // built.
        var data = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

        // Missing text elements map to null. BuildService and ManualExport become 0 when absent or
        // not integers; for example, "1" gives 1 and "yes" gives 0.
        var invoice = new InvoiceRequest
        {
            InvoiceType = data.Element("str_type_of_invoice")?.Value,
            InvoiceNumber = data.Element("str_no")?.Value,
            Address1 = data.Element("str_invoice_address1")?.Value,
            Address2 = data.Element("str_invoice_address2")?.Value,
            PostCode = data.Element("str_invoice_postcode")?.Value,
            City = data.Element("str_invoice_city")?.Value,
            Name = data.Element("str_invoice_name")?.Value,
            Marking = data.Element("str_invoicemarking")?.Value,
            Manager = data.Element("int_manager")?.Value,
            BuildService = int.TryParse(data.Element("int_buildservice")?.Value, out var buildService) ? buildService : 0,
            ManualExport = int.TryParse(data.Element("int_manualexport")?.Value, out var manualExport) ? manualExport : 0,
            Project = data.Element("str_project")?.Value,
            TaxReductionDescriptionOrProperty = data.Element("str_tax_reduction_description_or_property")?.Value,
            TaxReductionHousingCooperativeIdentityNumber = data.Element("str_tax_reduction_housing_cooperative_identity_number")?.Value,
            Date = data.Element("time_date")?.Value,
            Profitcentre = data.Element("str_profitcentre")?.Value,
            PreInvoiceId = model.WriteBackId,
            AttachmentCount = GetAttachmentCount(data).ToString(),
            Lines = new List<InvoiceLine>()
        };

        // Descendants finds row elements at any depth, in document order, so nested rows are
        // exported too.
        foreach (var item in data.Descendants("row"))
        {
            var line = new InvoiceLine
            {
                Name = item.Element("str_name")?.Value,
                TypeOfRow = item.Element("str_type_of_row")?.Value
            };

            // Any row whose type is not exactly "T", including a row with no type element, is
            // exported as type "A" with article and amount fields. A "T" row keeps only its name
            // and type.
            if (item.Element("str_type_of_row")?.Value != "T")
            {
                line.TypeOfRow = "A";
                line.ImportedArticleNumber = item.Element("str_imported_articleno")?.Value;
                // Values that cannot be parsed become 0, and parsing uses the invariant culture's
                // decimal separator.
                line.Quantity = decimal.TryParse(item.Element("dec_quantity")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var quantity) ? quantity : 0m;
                line.Unit = item.Element("str_unit")?.Value;
                line.Price = decimal.TryParse(item.Element("dec_price")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var price) ? price : 0m;
                // PriceSum is taken from the data as given and is not computed from quantity,
                // price or discount.
                line.PriceSum = decimal.TryParse(item.Element("dec_pricesum")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var priceSum) ? priceSum : 0m; 
                line.Discount = decimal.TryParse(item.Element("dec_discount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var discount) ? discount : 0m;
            }

            // "T" rows are added as well, so the line order matches the row order in the data.
            invoice.Lines.Add(line);
        }
        
        return invoice;
    }

    /// <summary>
    /// Yields, lazily, the integer value of each direct child with the given name, skipping values
    /// that are not integers; for example, "12", "x" and "7" yield 12 and 7.
    /// </summary>
    private static IEnumerable<int> GetIds(XElement documentRoot, string elementName)
    {
        foreach (var item in documentRoot.Elements(elementName))
        {
            if (int.TryParse(item.Value, out var id))
            {
                yield return id;
            }
        }
    }
}
