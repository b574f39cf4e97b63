/*
 * Exports an approved supplier invoice. When the XML root has int_status 3, the code builds and
 * posts a journal entry with one ledger entry per row. It then downloads the invoice document from
 * an absolute http or https address, posts it if it is at most 1,048,576 bytes, and posts the
 * supplier invoice linked to the journal entry and the document. The created invoice's
 * ConsecutiveNumber is written back through the write-back id. Any failure sets the export error
 * and the ExportError status, then is rethrown wrapped.
 */
namespace ZalsaLio.ExternalSync.BL.Export.SupplierInvoice
{
    using System;
    using System.Net;
    using System.Xml.Linq;

    using BlInfoApiWrapper.Dto;

    using ZalsaLio.Core.Services.ExternalSync;
    using ZalsaLio.Core.Services.SupplierInvoice;
    using ZalsaLio.Core.Types.Enums;
    using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
    using ZalsaLio.Core.Types.Extensions.String.ToDecimal;
    using ZalsaLio.Core.Types.Extensions.String.ToInt;

    /// <summary>
    /// Specifies the <see cref="SupplierInvoiceCreateExport"/>.
    /// </summary>
    public class SupplierInvoiceCreateExport : IBLExportProvider
    {
        private readonly IBLRepository _repository;
        /// <summary>
        /// One WebClient per export instance, created in the constructor and used for the document
        /// download.
        /// </summary>
        private readonly WebClient _client;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly ExportSyncConfig _syncConfig;

        /// <summary>
        /// Initializes a new instance of the <see cref="SupplierInvoiceCreateExport"/> class.
        /// </summary>
        /// <param name="repository">The <see cref="IBLRepository"/>.</param>
        /// <param name="supplierInvoiceService">The <see cref="ISupplierInvoiceService"/>.</param>
        /// <param name="syncConfig">The <see cref="ExportSyncConfig"/>.</param>
        public SupplierInvoiceCreateExport(
            IBLRepository repository,
            ISupplierInvoiceService supplierInvoiceService,
            ExportSyncConfig syncConfig)
        {
            this._repository = repository;
            this._client = new WebClient();
            this._supplierInvoiceService = supplierInvoiceService;
            this._syncConfig = syncConfig;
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
        /// SupplierInvoiceCreateExport failed.
        /// </exception>
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            // Nothing changes row here, so every ledger entry gets Quantity 1.
            int row = 1;
            // Declared outside the try so the result can be built after it.
            PostSupplierInvoiceRequestItem supplierInvoice = new PostSupplierInvoiceRequestItem();
            // Parsed before the try so the catch block can write errors back with it.
            int writeBackId = StringToInt.ToInt(model.WriteBackId);

            try
            {
                var journalEntry = new PostJournalRequestItem();
                // A missing root, a missing status or any status other than 3 returns an empty
                // response, and nothing is posted.
                if (model.Data.Root == null || model.Data.Root.Element("int_status")?.Value.ToNullableInt() != 3)
                {
                    return new EmptyResponse();
                }

                journalEntry.EntryInfoBy = "MELRORO";
                // Entry and locking dates are today's local date as yyyy-MM-dd. The journal entry
                // and report dates come from the invoice date.
                journalEntry.EntryInfoDate = DateTime.Now.ToString("yyyy-MM-dd");
                journalEntry.JournalEntryDate = model.Data.Root?.Element("str_invoice_date")?.Value;
                journalEntry.JournalEntryText = "Lev.fakt "
                                                + model.Data.Root?.Element("str_invoice_number")?.Value + " "
                                                + model.Data.Root?.Element("str_supplier_name")?.Value;
                // "L" is used when no prefix is configured, whether it is null or empty.
                journalEntry.JournalId = string.IsNullOrEmpty(this._syncConfig.VerificationSeriesPrefix) ? "L" : this._syncConfig.VerificationSeriesPrefix;
                journalEntry.JournalName = "Huvudserie";
                journalEntry.LockingInfoBy = null;
                journalEntry.LockingInfoDate = DateTime.Now.ToString("yyyy-MM-dd");
                journalEntry.ReportDate = model.Data.Root?.Element("str_invoice_date")?.Value;

                supplierInvoice.SupplierId = model.Data.Root?.Element("str_supplier_number")?.Value;
                supplierInvoice.InvoiceNumber = model.Data.Root?.Element("str_invoice_number")?.Value;
                supplierInvoice.InvoiceDate = model.Data.Root?.Element("str_invoice_date")?.Value;
                supplierInvoice.DueDate = model.Data.Root?.Element("str_due_date")?.Value;

                // The amount's sign depends on the invoice type. For "K", a total of "1250,50"
                // gives -1250.50, and for "F" it gives 1250.50. Any other type leaves both amounts
                // at their default. A missing total gives zero.
                if (model.Data.Root?.Element("str_type_of_invoice")?.Value == "K")
                {
                    supplierInvoice.AmountInLocalCurrency = -(model.Data.Root?.Element("dec_total")?.Value
                        .Replace(',', '.').ToDecimal()) ?? decimal.Zero;
                    supplierInvoice.AmountInOriginalCurrency = -(model.Data.Root?.Element("dec_total")?.Value
                        .Replace(',', '.').ToDecimal()) ?? decimal.Zero;
                }

                if (model.Data.Root?.Element("str_type_of_invoice")?.Value == "F")
                {
                    supplierInvoice.AmountInLocalCurrency = model.Data.Root?.Element("dec_total")?.Value
                        .Replace(',', '.')
                        .ToDecimal() ?? decimal.Zero;
                    supplierInvoice.AmountInOriginalCurrency = model.Data.Root?.Element("dec_total")?.Value
                        .Replace(',', '.')
                        .ToDecimal() ?? decimal.Zero;
                }

                supplierInvoice.Currency = model.Data.Root?.Element("str_currency_code")?.Value;
                supplierInvoice.ProjectId = model.Data.Root?.Element("str_project")?.Value;
                supplierInvoice.CostCenterId = model.Data.Root?.Element("str_profit_centre")?.Value;
                supplierInvoice.CostBearerId = "";
                supplierInvoice.Comment = "";
                supplierInvoice.ExternalWatch = false;
                supplierInvoice.LockedFromPayment = false;
                supplierInvoice.Ocr = model.Data.Root?.Element("str_organisation_number")?.Value;
                supplierInvoice.Paid = false;
                supplierInvoice.Preliminary = false;
                supplierInvoice.RegisteredByUser = "exportuser";
                supplierInvoice.Attested = true;

                if (model.Data.Root != null)
                {
                    // Each row becomes a ledger entry dated with the invoice date. Its amount uses
                    // the same comma-to-point conversion.
                    foreach (var item in model.Data.Root?.Descendants("row"))
                    {
                        var glItem = new GetLedgerEntryResponseItem
                        {
                            AccountId = item.Element("str_account_number")?.Value,
                            Amount = item.Element("dec_amount")?.Value.Replace(',', '.').ToDecimal() ?? decimal.Zero,
                            CostBearerId = "",
                            CostCenterId = item.Element("str_profit_centre")?.Value,
                            Date = supplierInvoice.InvoiceDate,
                            ProjectId = item.Element("str_project")?.Value,
                            Quantity = row,
                            Text = "",
                        };

                        journalEntry.LedgerEntries.Add(glItem);
                    }
                }

                // The journal is posted first because its date and ids are copied onto the
                // supplier invoice. A later failure leaves this journal posted.
                var postedJournalEntry = this._repository.PostJournal(journalEntry);
                var client = this._client;

                var url = model.Data.Root?.Element("document")?.Value;
                if (url == null)
                {
                    // A missing document element counts as an error and goes to the catch.
                    throw new InvalidOperationException();
                }

                // Only absolute http and https addresses are downloaded. Any other scheme, or a
                // relative address, is rejected.
                if (!Uri.TryCreate(url, UriKind.Absolute, out var documentUri)
                    || (documentUri.Scheme != Uri.UriSchemeHttp && documentUri.Scheme != Uri.UriSchemeHttps))
                {
                    throw new InvalidOperationException("Unsupported document address.");
                }

                var document = client.DownloadData(documentUri);

                // A document over 1,048,576 bytes is not posted, and the invoice is then posted
                // with no document id.
                if (document.Length <= 1048576)
                {
                    var file = this._repository.PostDocument(document, "file", "levfakt.pdf");
                    supplierInvoice.DocumentIds.Add(file.Id.ToString());
                }

                supplierInvoice.JournalEntryDate = postedJournalEntry.JournalEntryDate;
                supplierInvoice.JournalEntryId = postedJournalEntry.JournalEntryId;
                supplierInvoice.JournalId = postedJournalEntry.JournalId;

                // The created invoice's ConsecutiveNumber is stored as the document number for the
                // write-back id.
                var created = this._repository.PostSupplierInvoice(supplierInvoice);
                this._supplierInvoiceService.UpdateDocumentNumber(
                    new UpdateDocumentNumberModel(writeBackId, created.ConsecutiveNumber));
            }
            catch (Exception e)
            {
                // Set error
                string errorMessage = e.ConcatenateMessages();
                // Both the error text and the ExportError status are set, and then the exception
                // is rethrown.
                this._supplierInvoiceService.SetExportError(writeBackId, errorMessage);
                this._supplierInvoiceService.UpdateStatus(
                    new UpdateStatusModel(writeBackId, SupplierInvoiceStatus.ExportError));
                throw new Exception("SupplierInvoiceCreateExport failed.", e);
            }

            // The result wraps the posted request, including the journal and document ids added
            // above.
            return new SupplierInvoiceCreateExportResult(supplierInvoice);
        }
    }
}
