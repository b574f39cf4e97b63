/*
 * Exports an approved supplier invoice from its XML record to the accounting API and writes the
 * outcome back to the local supplier invoice. Execute fetches the supplier, uploads any attachment
 * and maps each row's project and profit centre to guids. It then creates the invoice, reads back
 * its voucher to set the local document number, and stores a local-currency rate. A failure before
 * the rate step records the error text and an error status locally and is rethrown; the rate step
 * swallows its own errors.
 */
using System;
using System.Threading;
using System.Xml.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedProfitCentre;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.String.ToDecimal;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
    public class SupplierInvoiceCreateExport : IVismaEEkonomiExportProvider
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedProfitCenterService _importedProfitCenterService;
        private readonly IImportedProjectService _importedProjectService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly ExportSyncConfig _config;
        private readonly ILogger<SupplierInvoiceCreateExport> _logger;
        
        public SupplierInvoiceCreateExport(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedProfitCenterService importedProfitCenterService,
            IImportedProjectService importedProjectService, ISupplierInvoiceService supplierInvoiceService, ExportSyncConfig config, ILogger<SupplierInvoiceCreateExport> logger)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedProfitCenterService = importedProfitCenterService;
            _importedProjectService = importedProjectService;
            _supplierInvoiceService = supplierInvoiceService;
            
            _config = config;
            _logger = logger;
        }

        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            var supplierInvoice = new SupplierInvoiceExport();
            // Read before the try block so that the catch can record the error on the same local
            // invoice.
            var supplierInvoiceId = model.WriteBackId.ToInt();
            
            try
            {
                // A null root is required to fail. Missing dec_total, dec_vat_amount or
                // str_currency_code elements also throw further down and end in the catch, while
                // other missing elements just leave their fields null.
                var root = model.Data.Root ?? throw new NullReferenceException("Root of XDocument is null.");
                var intStatus = root.Element("int_status")?.Value;
                // The approved status is formatted as plain decimal digits and compared with
                // int_status as text. Any other value, or a missing element, returns an
                // EmptyResponse and writes no status or error.
                var status = ((int)SupplierInvoiceStatus.Approved).ToString("D");
                if (intStatus != status)
                {
                    return new EmptyResponse();
                }

                var supplierNumber = root.Element("str_supplier_number")?.Value;
                var supplierName = root.Element("str_supplier_name")?.Value;

                // Supplier (minimum)
                var supplier = _vismaEEkonomiRepository.GetSupplier(supplierNumber);

                // The supplier is fetched from the API by its number, and only its Id goes into
                // the payload.
                supplierInvoice.SupplierId = supplier.Id;

                // Invoice number
                supplierInvoice.InvoiceNumber = root.Element("str_invoice_number")?.Value;

                // OCR or not OCR
                if (root.Element("int_ocr_supplier")?.Value == "1")
                {
                    // For OCR suppliers, the organisation-number element fills OcrNumber, or an
                    // empty string if it is absent; no Message is set on this branch.
                    supplierInvoice.OcrNumber = root.Element("str_organisation_number")?.Value ?? string.Empty;
                }
                else
                {
                    // If string length greater than max length cut down string
                    var message = supplierInvoice.InvoiceNumber.Length <= 25
                        ? supplierInvoice.InvoiceNumber
                        : supplierInvoice.InvoiceNumber.Substring(0, 25);

                    // Message holds at most 25 characters of the invoice number; for example, a
                    // 30-character number keeps its first 25. A missing invoice number throws
                    // here.
                    supplierInvoice.Message = message;
                }

                // Total amount
                supplierInvoice.TotalAmount = decimal.Parse(root.Element("dec_total")?.Value ?? throw new NullReferenceException("dec_total is null."));

                // Credit invoice
                supplierInvoice.IsCreditInvoice = root.Element("str_type_of_invoice")?.Value == "K";

                // Invoice date
                supplierInvoice.InvoiceDate = root.Element("str_invoice_date")?.Value;

                // Due date
                supplierInvoice.DueDate = root.Element("str_due_date")?.Value;

                // Currency code
                supplierInvoice.CurrencyCode = root.Element("str_currency_code").Value;

                // Attachments
                var attachmentUrl = root.Element("document")?.Value;
                // Only a non-blank document value triggers an upload. The id of the returned
                // attachment is then linked to the invoice.
                if (!string.IsNullOrWhiteSpace(attachmentUrl))
                {
                    // The file is named after the invoice number; for example, 1234 gives
                    // "1234.pdf".
                    var attachmentName = supplierInvoice.InvoiceNumber + ".pdf";
                    var attachmentResult = _vismaEEkonomiRepository.CreateAttachment(new AttachmentUploadExport { Url = attachmentUrl, ContentType = "application/pdf", FileName = attachmentName });
                    supplierInvoice.Attachments.Add(attachmentResult.Id);
                }

                // VAT amount
                supplierInvoice.Vat = decimal.Parse(root.Element("dec_vat_amount")?.Value ?? throw new NullReferenceException("dec_vat_amount is null."));

                // Rows
                foreach (var row in root.Descendants("row"))
                {
                    // Every row element at any depth under the root becomes one payload row. Its
                    // project and profit-centre numbers are looked up as guids scoped to the
                    // config's company.
                    var projectNumber = row.Element("str_project")?.Value;
                    var projectGuidId = _importedProjectService.GetGuidId(new ProjectGuidIdModel(_config.CompanyId, projectNumber));
                    var profitCenterNumber = row.Element("str_profit_centre")?.Value;
                    var profitCenterGuidId = _importedProfitCenterService.GetGuidId(new ProfitCentreGuidIdModel(_config.CompanyId, profitCenterNumber));

                    // An unmatched profit centre leaves CostCenterItemId1 null, while an unmatched
                    // project gives an empty ProjectId string. A missing account element gives 0.
                    SupplierInvoiceRowExport sir = new()
                    {
                        AccountNumber = row.Element("str_account_number")?.Value.ToInt() ?? 0,
                        AccountName = row.Element("str_account_text")?.Value,
                        CostCenterItemId1 = profitCenterGuidId.HasValue ? profitCenterGuidId.Value.ToString() : null,
                        ProjectId = projectGuidId.ToString(),
                    };

                    // Row amounts are parsed with the thread's current culture, just as
                    // decimal.Parse does for the header totals.
                    var culture_thread = Thread.CurrentThread.CurrentCulture;
                    // A missing dec_amount element gives 0, which ends up on the debit side.
                    var amount = row.Element("dec_amount")?.Value.ToDecimal(0.0m, culture_thread) ?? 0.0m;
                    // Negative amounts become credits and all others become debits, each rounded
                    // to two places with banker's rounding: -12.345 credits 12.34, and 19.999
                    // debits 20.00.
                    if (amount < 0)
                    {
                        sir.CreditAmount = decimal.Round(Math.Abs(amount), 2);
                    }
                    else
                    {
                        sir.DebetAmount = decimal.Round(amount, 2);
                    }

                    supplierInvoice.Rows.Add(sir);
                }
                
                // Create supplier invoice
                var reply = _vismaEEkonomiRepository.CreateSupplierInvoice(supplierInvoice);

                // Get the voucher of the reply
                var supplierVoucher = _vismaEEkonomiRepository.GetVoucherWithId(reply.VoucherId);
                
                // The invoice already exists remotely at this point. The voucher's date, together
                // with the reply's voucher number, yields the local document number.
                if ( supplierVoucher == null)
                    throw new InvalidOperationException($"GetVoucherWithId() failed for voucher id: '{reply.VoucherId}'.");

                var replyVoucher = reply.VoucherNumber;
                var documentNumber = HelperMethods.GetCorrectDocumentNo(supplierVoucher.VoucherDate, replyVoucher);

                _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumber(supplierInvoiceId, documentNumber));

                // Runs last and never throws, so a missing rate only leaves the local sum unset.
                StoreLocalSum(reply, supplierInvoiceId);
            }
            catch (Exception e)
            {
                // The messages gathered by ConcatenateMessages become the stored error text. The
                // status is then set to ErrorFromExternalSystem before the exception is rethrown,
                // wrapped.
                var error = ExceptionConcatenateMessages.ConcatenateMessages(e);
                _supplierInvoiceService.SetExportError(supplierInvoiceId, error);
                _supplierInvoiceService.UpdateStatus(new UpdateStatus(supplierInvoiceId, SupplierInvoiceStatus.ErrorFromExternalSystem));
                throw new Exception("SupplierInvoiceCreateExport failed.", e);
            }

            // The result wraps the payload built here, not the API's reply.
            return new SupplierInvoiceExportResult(supplierInvoice);
        }

        // Store the local-currency rate on the supplier invoice. Failures are logged
        // and do not fail the export.
        private void StoreLocalSum(VismaEEkonomiApi.Models.Export.SupplierInvoiceExportResult reply, int supplierInvoiceId)
        {
            try
            {
                // For example, with no positive CurrencyRate, a remaining amount of 1100 in local
                // currency and 100 in invoice currency gives 11. A zero on either side gives null.
                var localSum = SupplierInvoiceLocalCurrency.LocalCurrencyRate(reply);

                if (localSum == null)
                {
                    _logger?.LogWarning(
                        "Spiris export: no rate in the reply for supplierinvoice {SupplierInvoiceId} (CurrencyCode: {CurrencyCode}, CurrencyRate: {CurrencyRate}, RemainingAmount: {RemainingAmount}, RemainingAmountInvoiceCurrency: {RemainingAmountInvoiceCurrency}). The local-currency sum is not set.",
                        supplierInvoiceId, reply?.CurrencyCode, reply?.CurrencyRate, reply?.RemainingAmount, reply?.RemainingAmountInvoiceCurrency);

                    return;
                }

                _supplierInvoiceService.SetLocalSum(supplierInvoiceId, localSum.Value);

                _logger?.LogInformation("Spiris export: rate {Rate} ({CurrencyCode}) given to setSupplierinvoiceLocalSum for supplierinvoice {SupplierInvoiceId}",
                    localSum.Value, reply.CurrencyCode, supplierInvoiceId);
            }
            catch (Exception ex)
            {
                // The logger call has its own guard, so a failing logger cannot turn this step
                // into an export failure.
                try
                {
                    _logger?.LogError(ex, "Spiris export: failed to set the local-currency sum on supplierinvoice {SupplierInvoiceId}", supplierInvoiceId);
                }
                catch
                {
                    // logging failures are ignored
                }
            }
        }
    }
}
