/*
 * Builds a customer invoice draft from a pre-invoice XML document, sends it to Visma eEkonomi,
 * then optionally uploads attachments to that draft. Customer, project, profit centre and article
 * numbers are mapped to GUIDs through the imported services. Each row element becomes a text row
 * or an article row, and prices for private customers get the configured VAT added. A failure
 * while building or creating the draft stores the concatenated error messages on the pre-invoice
 * named by model.WriteBackId and rethrows it wrapped. A failure in the attachment stage is only
 * logged.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ImportedArticle;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.Core.Types.Extensions.String.ToDecimal;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.VismaEEkonomi.Export.Customers;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class CustomerInvoiceCreateExport : IVismaEEkonomiExportProvider
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedArticleService _importedArticleService;
    private readonly IImportedCustomerService _importedCustomerService;
    private readonly IImportedProjectService _importedProjectService;
    private readonly IImportedProfitCenterService _importedProfitCenterService;
    private readonly IPreInvoiceService _preInvoiceService;
    private readonly ISupplierInvoiceService _supplierInvoiceService;
    private readonly IAttachmentService _attachmentService;
    private readonly ILogger<CustomerInvoiceCreateExport> _logger;
    private readonly int _companyId;
    private readonly decimal _vatPercentage;
    private readonly ExportSyncConfig _config;

    public CustomerInvoiceCreateExport(IVismaEEkonomiRepository vismaEEkonomiRepository,
        IImportedArticleService importedArticleService,
        IImportedCustomerService importedCustomerService,
        IImportedProjectService importedProjectService,
        IImportedProfitCenterService importedProfitCenterService,
        IPreInvoiceService preInvoiceService,
        ISupplierInvoiceService supplierInvoiceService,
        IAttachmentService attachmentService,
        ILogger<CustomerInvoiceCreateExport> logger,
        ExportSyncConfig config)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedArticleService = importedArticleService;
        _importedCustomerService = importedCustomerService;
        _importedProjectService = importedProjectService;
        _importedProfitCenterService = importedProfitCenterService;
        _preInvoiceService = preInvoiceService;
        _supplierInvoiceService = supplierInvoiceService;
        _attachmentService = attachmentService;
        _logger = logger;
        _companyId = config.CompanyId;
        // Strips "%" and turns a decimal comma into a point before conversion, so "25%" becomes
        // "25" and "12,5" becomes "12.5"; a missing setting gives 0.
        _vatPercentage = config.PrivateCustomerVatPercentage?.Replace("%", string.Empty).Replace(',', '.')
            .ToDecimal() ?? 0;
        _config = config;
    }
    public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
    {
        // Created outside the try so the finished model can be put in the result after it.
        CustomerInvoiceDraftExport exportModel = new CustomerInvoiceDraftExport();
        CustomerInvoiceDraftExportResult invoice;

        try
        {
            var element = model.Data.Root ?? throw new NullReferenceException("Root of XDocument is null.");
            exportModel.EuThirdParty = false;
            exportModel.CustomerId = _importedCustomerService
                .GetGuidId(new CustomerGuidIdModel(_companyId, element.Element("str_no")?.Value)).ToString();
            exportModel.RotReducedInvoicingType = default;

            var projectId = _importedProjectService
                .GetGuidId(new ProjectGuidIdModel(_companyId, element.Element("str_project")?.Value)).ToString();

            var profitCenter = _importedProfitCenterService
                .GetGuidId(new ProfitCentreGuidIdModel(_companyId, element.Element("str_profitcentre")?.Value));

            // With no profit centre GUID, article rows get a null cost centre item.
            var profitCenterModel = profitCenter.HasValue ? profitCenter.Value.ToString() : null;
            // Only the exact value "0" turns this off, so a missing int_buildservice element
            // counts as true.
            var IsBuildService = element.Element("int_buildservice")?.Value != "0";
            // A missing element makes the comparison null, so the customer is then treated as not
            // private.
            var IsPrivateCustomer = element.Element("int_private_customer")?.Value.ToInt() > 0;

            // Descendants matches row elements at any depth under the root, in document order.
            foreach (var row in element.Descendants("row"))
            {
                var exportRow = new CustomerInvoiceDraftRowExport();
                // Text rows carry only the name, with zero quantity and price and no article or
                // project.
                if (row.Element("str_type_of_row")?.Value == "T")
                {
                    exportRow.IsTextRow = true;
                    exportRow.Text = row.Element("str_name")?.Value;
                    exportRow.Quantity = 0;
                    exportRow.UnitPrice = 0;
                }
                else
                {
                    exportRow.IsTextRow = false;
                    exportRow.ArticleId = _importedArticleService
                        .GetGuidId(
                            new ArticleGuidIdModel(_companyId, row.Element("str_imported_articleno")?.Value))
                        .ToString();
                    exportRow.Text = row.Element("str_name")?.Value;
                    // A missing quantity becomes 0; decimal commas are turned into points first.
                    exportRow.Quantity = row.Element("dec_quantity")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                    if (IsPrivateCustomer)
                    {
                        // Example: price 100 with a VAT setting of 25 gives 125.00.
                        var priceVat = AddVat(row.Element("dec_price")?.Value.Replace(',', '.').ToDecimal() ?? 0, this._vatPercentage);
                        exportRow.UnitPrice = priceVat;
                    }                        
                    else
                        exportRow.UnitPrice = row.Element("dec_price")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                    exportRow.ProjectId = projectId;

                    var discount = row.Element("dec_discount")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                    // The source gives a percent and the draft takes a fraction. Example: 12.345
                    // becomes 0.12345, and rounding to 4 places gives 0.1234.
                    exportRow.DiscountPercentage = decimal.Round(discount / 100, 4);

                    exportRow.CostCenterItemId1 = profitCenterModel;
                }
                // Set on text and article rows alike.
                exportRow.ReversedConstructionServicesVatFree = IsBuildService;
                exportModel.Rows.Add(exportRow);
            }

            exportModel.YourReference = element.Element("str_invoice_name")?.Value;
            exportModel.OurReference = element.Element("str_manager")?.Value;
            exportModel.BuyersOrderReference = element.Element("str_invoicemarking")?.Value;
            exportModel.InvoiceCustomerName = element.Element("str_assigner")?.Value;
            exportModel.ReverseChargeOnConstructionServices = IsBuildService;
            exportModel.IncludesVat = false;
            exportModel.InvoiceDate = element.Element("time_date")?.Value;

            // This is the only assignment of invoice; every other path out of the try goes through
            // the rethrowing catch, so invoice is set at the return.
            invoice = _vismaEEkonomiRepository.CreateCustomerInvoice(exportModel);

            var invoiceDraftId = invoice.Id;
            
            // Attachments are sent only after the draft exists, because each upload needs its id.
            // The inner try keeps an attachment failure from reaching the outer catch.
            if (_config.ExportInvoiceAttachmentEnabled)
            {
                try
                {
                    // Supplier invoice attachments
                    foreach (var supplierInvoiceId in GetIdsFromSync(element, "int_supplierinvoice_included_id"))
                    {
                        // Supplier invoice attachments are always sent as PDF, named "<supplier
                        // name> <invoice number>.pdf".
                        var supplierInvoiceAttachment = _supplierInvoiceService.GetAttachment(supplierInvoiceId);
                        _vismaEEkonomiRepository.CreateCustomerInvoiceDraftAttachment(new CustomerInvoiceDraftAttachmentExport
                        {
                            DocumentId = invoiceDraftId,
                            ContentType = "application/pdf",
                            FileName = $"{supplierInvoiceAttachment.SupplierName} {supplierInvoiceAttachment.InvoiceNumber}.pdf",
                            Data = Convert.ToBase64String(supplierInvoiceAttachment.Blob)
                        });
                    }

                    // Pre invoice attachments
                    foreach (var attachmentId in GetIdsFromSync(element, "int_attachment"))
                    {
                        // When content type or file name is missing, PDF and "Attachment_<id>.pdf"
                        // are used instead.
                        var attachment = _attachmentService.Get(attachmentId);
                        _vismaEEkonomiRepository.CreateCustomerInvoiceDraftAttachment(new CustomerInvoiceDraftAttachmentExport
                        {
                            DocumentId = invoiceDraftId,
                            ContentType = attachment.ContentType ?? "application/pdf",
                            FileName = attachment.FileName ?? $"Attachment_{attachmentId}.pdf",
                            Data = Convert.ToBase64String(attachment.Blob)
                        });
                    }
                }
                catch (Exception ex)
                {
                    // Uploads that finished before the failure stay on the draft, and the export
                    // still returns success.
                    _logger.LogError(ex, "CustomerInvoiceCreateExport: error while exporting attachments.");
                }
            }
        }
        catch (Exception e)
        {
            var exceptionMessage = e.ConcatenateMessages();
            // WriteBackId must hold the pre-invoice's integer id, because int.Parse throws
            // otherwise.
            var preInvoiceId = int.Parse(model.WriteBackId);

            //Set error column in PreInvoice table.
            _preInvoiceService.SetExportError(preInvoiceId, exceptionMessage);
            // The original exception is kept as the inner exception.
            throw new Exception("CustomerInvoiceCreateExport failed.", e);
        }

        // The draft id from the API is passed on as the GUID string that the result parses.
        return new CustomerInvoiceExportResult(exportModel, invoice.Id);
    }

    /// <summary>
    /// Adds VAT and rounds to two decimals with Math.Round's default midpoint rule. Example: 99.99
    /// at 25 gives 124.9875, which becomes 124.99.
    /// </summary>
    private static decimal AddVat(decimal price, decimal vatPercentage)
        => Math.Round(price * ((vatPercentage / 100) + 1), 2);

    /// <summary>
    /// Yields, lazily, the integer values of the root's direct children with the given name. Values
    /// that do not parse as integers are skipped without error.
    /// </summary>
    private static IEnumerable<int> GetIdsFromSync(XElement documentRoot, string elementName)
    {
        foreach (var element in documentRoot.Elements(elementName))
        {
            if (int.TryParse(element.Value, out var id))
                yield return id;
        }
    }
}
