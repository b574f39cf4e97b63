/*
 * Exports an invoice as an order. The root of the model's XML is mapped to an order with lines.
 * The order is posted through the API client, and when the configuration enables attachments,
 * supplier invoice PDFs and attachments are uploaded to the created order. A failure in mapping or
 * posting is written back to the pre-invoice through its write-back id and rethrown wrapped. A
 * failure in uploading is only logged, so the export still succeeds. The result carries the
 * serialized order and the created order's Id.
 */
namespace ZalsaLio.ExternalSync.BL.Export.Invoice.Create
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;

    using Microsoft.Extensions.Logging;
    using Newtonsoft.Json;

    using ZalsaLio.Core.Services.Attachment;
    using ZalsaLio.Core.Services.ExternalSync;
    using ZalsaLio.Core.Services.PreInvoice;
    using ZalsaLio.Core.Services.SupplierInvoice;
    using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
    using ZalsaLio.Core.Types.Extensions.String.ToDecimal;
    using ZalsaLio.Core.Types.Extensions.String.Truncate;
    using ZalsaLio.ExternalSync.BL.ApiClient;
    using ZalsaLio.ExternalSync.BL.ApiClient.Export;
    using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
    using ZalsaLio.ExternalSync.BL.ApiClient.Models;

    using OrderLine = ZalsaLio.ExternalSync.BL.ApiClient.Models.OrderLine;

    /// <summary>
    /// Specifies the <see cref="InvoiceCreateExport"/>.
    /// </summary>
    public class InvoiceCreateExport : IBLExportProvider
    {
        private readonly IBLRepository _repository;
        private readonly IBjornLundenApiClient _client;
        private readonly IPreInvoiceService _preInvoiceService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IAttachmentService _attachmentService;
        /// <summary>
        /// Supplies the attachment switch and the VAT and no-VAT account ids used for each line.
        /// </summary>
        private readonly ExportSyncConfig _config;
        private readonly ILogger<InvoiceCreateExport> _logger;

        /// <summary>
        /// Initializes a new instance of the <see cref="InvoiceCreateExport"/> class.
        /// </summary>
        /// <param name="preInvoiceService">
        /// The <see cref="PreInvoiceService"/>.
        /// </param>
        public InvoiceCreateExport(IBLRepository repository, IBjornLundenApiClient client, IPreInvoiceService preInvoiceService, ISupplierInvoiceService supplierInvoiceService, IAttachmentService attachmentService, ExportSyncConfig config, ILogger<InvoiceCreateExport> logger)
        {
            this._repository = repository;
            this._client = client;
            this._preInvoiceService = preInvoiceService;
            this._supplierInvoiceService = supplierInvoiceService;
            this._attachmentService = attachmentService;
            this._config = config;
            this._logger = logger;
        }

        /// <summary>
        /// The execute.
        /// </summary>
        /// <param name="model">
        /// The model.
        /// </param>
        /// <returns>
        /// The <see cref="IExternalSyncExportResult"/>.
        /// </returns>
        /// <exception cref="Exception">
        /// InvoiceCreateExport failed.
        /// </exception>
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            // Declared outside the try so the return statement after it can read both values.
            OrderBase order;
            Order createdOrder;

            try
            {
                // Fails early with a clear message, and the outer catch records that message on
                // the pre-invoice.
                var document = model.Data.Root
                    ?? throw new NullReferenceException("Root of XDocument is null.");

                order = this.MapOrder(document);

                // Waits on the task synchronously, so an API failure is thrown here and handled by
                // the outer catch.
                createdOrder = this._client.Post<OrderBase, Order>(Endpoint.CreateOrder(), order).Result;

                // Uploads run only after the order exists, because their endpoint needs the
                // created order's EntityId.
                if (this._config.AttachmentsEnabled)
                {
                    // This inner catch keeps upload errors from reaching the outer catch, so a
                    // created order is never marked as an export error.
                    try
                    {
                        // Built once and shared by every upload to this order.
                        var orderAttachmentEndpoint = Endpoint.UploadOrderAttachment(createdOrder.EntityId);
                        
                        // Upload supplier invoices
                        foreach (int supplierInvoiceId in GetIds(document, "int_supplierinvoice_included_id"))
                        {
                            // Ids come from direct children named int_supplierinvoice_included_id,
                            // and values that are not integers are skipped. The file name is built
                            // from the supplier name and the invoice number.
                            var supplierInvoice = this._supplierInvoiceService.GetAttachment(supplierInvoiceId);

                            var attachmentUploadResult = this._client.Upload<AttachDocumentResponse>(
                                orderAttachmentEndpoint,
                                supplierInvoice.Blob,
                                $"{supplierInvoice.SupplierName} {supplierInvoice.InvoiceNumber}.pdf").Result;
                        }

                        // Upload attachments
                        foreach (int attachmentId in GetIds(document, "int_attachment"))
                        {
                            var attachment = this._attachmentService.Get(attachmentId);

                            // Falls back to Attachment_{id}.pdf when the attachment has no file
                            // name.
                            var attachmentUploadResult = this._client.Upload<AttachDocumentResponse>(
                                orderAttachmentEndpoint,
                                attachment.Blob,
                                attachment.FileName ?? $"Attachment_{attachmentId}.pdf").Result;
                        }
                    }
                    catch (Exception e)
                    {
                        // Uploads that ran before the failing one stay on the order, and the rest
                        // are skipped.
                        this._logger.LogError(e, $"{nameof(InvoiceCreateExport)}: Error uploading attachments for order {createdOrder.Id}");
                    }
                }
            }
            catch (Exception e)
            {
                // Set error
                string errorMessage = e.ConcatenateMessages();
                // The write-back id is parsed only on this error path. The error is stored before
                // the exception is rethrown with the original as its inner exception.
                int writeBackId = int.Parse(model.WriteBackId);
                this._preInvoiceService.SetExportError(writeBackId, errorMessage);
                throw new Exception("InvoiceCreateExport failed.", e);
            }

            return new InvoiceCreateExportResult(JsonConvert.SerializeObject(order), createdOrder.Id);
        }

        /// <summary>
        /// Maps header fields, then one line per row element.
        /// </summary>
        private OrderBase MapOrder(XElement document)
        {
            // Several text fields are cut to fixed lengths: 40 for Comment and YourReference, 20
            // for the order number and reference. Box comes from address1 and Street from
            // address2. NoVat is true unless int_buildservice is exactly "0", so a missing element
            // also gives true.
            var orderBase = new OrderBase
            {
                CostCenterId = document.Element("str_profitcentre")?.Value,
                Box = document.Element("str_invoice_address1")?.Value,
                City = document.Element("str_invoice_city")?.Value,
                Comment = document.Element("str_workingsite")?.Value.Truncate(40),
                CustomerId = document.Element("str_no")?.Value,
                CustomerOrderNumber = document.Element("str_invoicemarking")?.Value.Truncate(20),
                InvoiceDate = document.Element("time_date")?.Value,
                Name = document.Element("str_assigner")?.Value,
                NoVat = document.Element("int_buildservice")?.Value != "0",
                OrderReference = document.Element("str_invoicemarking")?.Value.Truncate(20),
                OurReference = document.Element("str_manager")?.Value,
                ProjectId = document.Element("str_project")?.Value,
                Street = document.Element("str_invoice_address2")?.Value,
                Zip = document.Element("str_invoice_postcode")?.Value,
                YourReference = document.Element("str_invoice_name")?.Value.Truncate(40)
            };

            // Descendants finds row elements at any depth, in document order, which is also the
            // order of the lines.
            foreach (var item in document.Descendants("row"))
            {
                var orderLine = new OrderLine();

                // Rows of type "T" become lines that have only a trimmed description, and no
                // article, quantity or price.
                if (item.Element("str_type_of_row")?.Value == "T")
                {
                    orderLine.Description = item.Element("str_name")?.Value.Trim();
                    orderBase.Lines.Add(orderLine);
                    continue;
                }

                orderLine.ArticleId = item.Element("str_imported_articleno")?.Value;
                orderLine.Description = item.Element("str_name")?.Value.Trim();
                // A decimal comma is turned into a point first, so "12,5" becomes 12.5. A missing
                // element gives 0. Delivered and ordered quantity take the same value.
                orderLine.DeliveredQuantity = item.Element("dec_quantity")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                orderLine.OrderedQuantity = item.Element("dec_quantity")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                orderLine.UnitPrice = item.Element("dec_price")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                // Project and cost centre come from the header, not from the row.
                orderLine.ProjectId = document.Element("str_project")?.Value;
                orderLine.Unit = item.Element("str_unit")?.Value;
                orderLine.DiscountPercentage = item.Element("dec_discount")?.Value.Replace(',', '.').ToDecimal() ?? 0;
                orderLine.CostCenterId = document.Element("str_profitcentre")?.Value;

                // Only nessesary if the value exists and is not null or empty
                if (!string.IsNullOrEmpty(this._config.NoVat) && !string.IsNullOrEmpty(this._config.Vat))
                {
                    orderLine.AccountId = orderBase.NoVat ? this._config.NoVat : this._config.Vat;
                }

                orderBase.Lines.Add(orderLine);
            }

            return orderBase;
        }

        /// <summary>
        /// Lazy iterator over direct children only. Values that do not parse as int are skipped
        /// without error.
        /// </summary>
        private static IEnumerable<int> GetIds(XElement documentRoot, string elementName)
        {
            foreach (var element in documentRoot.Elements(elementName))
            {
                if (int.TryParse(element.Value, out var value))
                    yield return value;
            }
        }
    }
}
