/*
 * Sends one local supplier invoice to Visma.net for an external sync row, and uses the row's
 * status and the invoice's stored document number to decide whether to create, update, delete or
 * skip it. Execute reads the status from the row's XML data. It skips rows that are not ready, or
 * that a newer row for the same invoice supersedes, and passes the rest to Send, which picks
 * Cancel, Create or Update. Create and Update then run shared steps from
 * SupplierInvoiceExportSteps for VAT, the local-currency sum and release, and Create also uploads
 * the PDF. The local document number follows Visma.net: it is set after a create and reset to 0
 * when the remote invoice is deleted, or is not found on cancel. Exceptions thrown while sending
 * are not caught here, except those from the PDF upload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.Services;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using SupplierInvoiceStatus = ZalsaLio.Core.Types.Enums.SupplierInvoiceStatus;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public partial class SendSupplierInvoiceExport
    {
        private readonly ExportConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IExternalSyncService _externalSyncService;
        private readonly Microsoft.Extensions.Logging.ILogger _logger;
        private readonly SupplierInvoiceExportSteps _steps;

        public SendSupplierInvoiceExport(ExportConfig config, IVismaNetApiClient client, ISupplierInvoiceService supplierInvoiceService, IExternalSyncService externalSyncService, Microsoft.Extensions.Logging.ILogger logger)
        {
            _config = config;
            _client = client;
            _supplierInvoiceService = supplierInvoiceService;
            _externalSyncService = externalSyncService;
            _logger = logger;
            _steps = new SupplierInvoiceExportSteps(config, client, supplierInvoiceService, logger);
        }

        /// <summary>
        /// Returns NotReadyForExportResult when int_status is missing, not a number, None,
        /// Registered or Deleted. Any result other than a skip clears the stored export error and
        /// may promote the local status; a skip leaves both untouched.
        /// </summary>
        public IExternalSyncExportResult Execute(IExternalSyncModelResult externalSync)
        {
            var status = GetStatus(externalSync);

            if (!IsReadyForExport(status))
            {
                return new NotReadyForExportResult();
            }

            // When a newer sync row exists for the same invoice, this row is skipped so that only
            // the latest row sends.
            var newerId = _externalSyncService.GetNewerExternalSyncId(externalSync);

            if (newerId.HasValue)
            {
                return SentSupplierInvoice.Skipped($"Skipped: the newer row {newerId} of the same supplier invoice sends the invoice.");
            }

            var supplierInvoiceId = externalSync.WriteBackId.ToInt(0);
            var supplierInvoice = _supplierInvoiceService.Get(supplierInvoiceId);
            // documentNo is 0 when the local invoice is not found, and Send treats 0 as not yet in
            // Visma.net.
            var documentNo = supplierInvoice?.DocumentNo ?? 0;
            // status has a value here, because IsReadyForExport is true only for a non-null
            // status.
            var result = Send(externalSync, status!.Value, supplierInvoiceId, documentNo);

            if (result.Action != SentSupplierInvoice.SKIPPED)
            {
                MarkSucceeded(supplierInvoiceId, status!.Value, supplierInvoice?.Status);
            }

            return result;
        }

        /// <summary>
        /// Cancelled invoices go to Cancel before any request is built. Otherwise 0 means create. A
        /// non-zero number is looked up, and the found invoice is skipped when released, recreated
        /// when its document type differs from the request's, and updated in place when the types
        /// match.
        /// </summary>
        private SentSupplierInvoice Send(IExternalSyncModelResult externalSync, int status, int supplierInvoiceId, int documentNo)
        {
            if (status == (int)SupplierInvoiceStatus.Cancelled)
            {
                return Cancel(externalSync, supplierInvoiceId, documentNo);
            }

            var request = CreateRequest(externalSync, status);

            if (documentNo == 0)
            {
                return Create(externalSync, request, status, supplierInvoiceId);
            }

            var numberText = documentNo.ToString(System.Globalization.CultureInfo.InvariantCulture);
            var existing = Find(request.documentType.value, numberText);

            if (existing == null)
            {
                // A stored number with no remote invoice stops the export here and leaves the
                // local number as it is; Cancel resets the number in the same situation.
                throw new Exception($"Visma.net has no supplier invoice {numberText} of the type {request.documentType.value} or {OtherDocumentType(request.documentType.value)}.");
            }

            if (IsReleased(existing))
            {
                return SentSupplierInvoice.Skipped(ReleasedNote(existing), numberText);
            }

            // The document type is part of the delete and update endpoints, so a type change is
            // handled by deleting the invoice under its old type and creating it again.
            if (!string.Equals(existing.DocumentType, request.documentType.value, StringComparison.OrdinalIgnoreCase))
            {
                _client.Delete(Endpoint.DeleteSupplierInvoice(_config.Url, existing.DocumentType, numberText)).GetAwaiter().GetResult();
                // The local number is reset before Create, so if Create throws, the record no
                // longer points at the deleted invoice and the next run takes the create path.
                _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(supplierInvoiceId, 0));

                var deletedNote = $"The document type changed from {existing.DocumentType} to {request.documentType.value}: deleted the supplier invoice {existing.DocumentType} {numberText}.";

                return Create(externalSync, request, status, supplierInvoiceId, deletedNote);
            }

            return Update(externalSync, request, existing, status, supplierInvoiceId, numberText);
        }

        /// <summary>
        /// The local status is raised to Finalized only when this row carried Finalized and the
        /// local invoice is still Saved; a missing local invoice gives a null current status and no
        /// change.
        /// </summary>
        private void MarkSucceeded(int supplierInvoiceId, int rowStatus, int? currentStatus)
        {
            _supplierInvoiceService.SetExportError(supplierInvoiceId, "");

            if (rowStatus == (int)SupplierInvoiceStatus.Finalized && currentStatus == (int)SupplierInvoiceStatus.Saved)
            {
                _supplierInvoiceService.UpdateStatus(new UpdateStatus(supplierInvoiceId, SupplierInvoiceStatus.Finalized));
            }
        }

        /// <summary>
        /// Steps run in this order: store the new number locally, check VAT and store the
        /// local-currency sum, upload the PDF, then release when finalized. Because the number is
        /// stored first, a later failing step such as a failed release still leaves the record
        /// pointing at the created invoice, so the next run updates it instead of creating another.
        /// A non-numeric number returns early with a note, and none of those steps run. Null notes
        /// are dropped by SentSupplierInvoice.
        /// </summary>
        private SentSupplierInvoice Create(IExternalSyncModelResult externalSync, SupplierInvoiceRequest request, int status, int supplierInvoiceId, string? firstNote = null)
        {
            var notes = new List<string> { firstNote };
            var endpoint = new Endpoint(_config.Url, "v1/supplierinvoice");
            var vismaDocumentType = request.documentType.value;
            var response = _client.Post(endpoint, request).GetAwaiter().GetResult();
            var number = SupplierInvoiceExportSteps.GetSubstringAfterSlash(response);

            if (!int.TryParse(number, out var vismaNumber))
            {
                return new SentSupplierInvoice("Created", request, number, notes.Concat(new[] { "The number of the supplier invoice is not a number: the document number is not set." }));
            }

            _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(supplierInvoiceId, vismaNumber));
            notes.Add(_steps.CheckVatAndStoreLocalSum(externalSync, vismaDocumentType, number, request.invoiceLines?.Length ?? 0));
            notes.Add(UploadAttachment(endpoint, externalSync, vismaNumber, vismaDocumentType));
            notes.Add(ReleaseIfFinalized(status, vismaDocumentType, number, supplierInvoiceId));

            return new SentSupplierInvoice("Created", request, number, notes);
        }

        private SentSupplierInvoice Update(IExternalSyncModelResult externalSync, SupplierInvoiceRequest request, ApiClient.Import.SupplierInvoice existing, int status, int supplierInvoiceId, string number)
        {
            var vismaDocumentType = request.documentType.value;
            var invoiceLines = request.invoiceLines ?? Array.Empty<ApiClient.Export.SupplierInvoiceLine>();
            var existingLines = (existing.InvoiceLines ?? Array.Empty<ApiClient.Import.SupplierInvoiceLine>()).Select(x => new ApiClient.Export.SupplierInvoiceLine
            {
                operation = "Delete",
                lineNumber = new Value<int>(x.lineNumber),
            });

            request.invoiceLines = existingLines.Concat(invoiceLines).ToArray();

            // Null properties are left out of the update.
            var updated = JObject.FromObject(request, JsonSerializer.Create(new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            }));

            _client.Put(Endpoint.UpdateSupplierInvoice(_config.Url, vismaDocumentType, number), updated).GetAwaiter().GetResult();

            var notes = new List<string>
            {
                _steps.CheckVatAndStoreLocalSum(externalSync, vismaDocumentType, number, invoiceLines.Length),
                ReleaseIfFinalized(status, vismaDocumentType, number, supplierInvoiceId),
            };

            // The JObject is kept as the sent data, so DebugData shows the body without its null
            // properties.
            return new SentSupplierInvoice("Updated", updated, number, notes);
        }

        /// <summary>
        /// The document type comes from str_type_of_invoice. When no remote invoice is found, the
        /// local number is reset to 0 but the result is a skip, so Execute does not clear the
        /// export error. A released remote invoice is left alone; any other is deleted and the
        /// local number is reset.
        /// </summary>
        private SentSupplierInvoice Cancel(IExternalSyncModelResult externalSync, int supplierInvoiceId, int documentNo)
        {
            if (documentNo == 0)
            {
                return SentSupplierInvoice.Skipped("Skipped: the supplier invoice is cancelled and has no document number, so it is not in Visma.net.");
            }

            var numberText = documentNo.ToString(System.Globalization.CultureInfo.InvariantCulture);
            var vismaDocumentType = VismaDocumentType(externalSync);
            var existing = Find(vismaDocumentType, numberText);

            if (existing == null)
            {
                _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(supplierInvoiceId, 0));

                return SentSupplierInvoice.Skipped($"Skipped: the supplier invoice is cancelled, and Visma.net has no supplier invoice {numberText}. The document number is set to 0.", numberText);
            }

            if (IsReleased(existing))
            {
                return SentSupplierInvoice.Skipped(ReleasedNote(existing), numberText);
            }

            // The delete uses the type on the found invoice, not the one derived from
            // str_type_of_invoice.
            _client.Delete(Endpoint.DeleteSupplierInvoice(_config.Url, existing.DocumentType, numberText)).GetAwaiter().GetResult();
            _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(supplierInvoiceId, 0));

            return new SentSupplierInvoice("Deleted", null, numberText, new[]
            {
                $"The supplier invoice is cancelled: deleted the supplier invoice {existing.DocumentType} {numberText}. The document number is set to 0.",
            });
        }

        /// <summary>
        /// Tries at most twice. A VismaNetSubAccountException on the first attempt resets
        /// MelroroSubAccountStore and retries, and on the second attempt it is rethrown. Any other
        /// exception leaves at once.
        /// </summary>
        private SupplierInvoiceRequest CreateRequest(IExternalSyncModelResult externalSync, int status)
        {
            SupplierInvoiceRequest? request = null;
            var attempt = 1;

            while (request == null)
            {
                try
                {
                    if (attempt > 1)
                    {
                        MelroroSubAccountStore.Reset(_config);
                    }

                    var subAccounts = MelroroSubAccountStore.GetSubAccountsForCompany(_config, _client);

                    request = externalSync.CreateSupplierInvoiceRequest(subAccounts);
                }
                catch (VismaNetSubAccountException)
                {
                    if (attempt == 2)
                    {
                        throw;
                    }
                }

                attempt++;
            }

            // hold is true for every status except Finalized.
            request.hold = new Value<bool>(status != (int)SupplierInvoiceStatus.Finalized);

            // When the request has no date, or has the default DateTime, str_invoice_date is
            // parsed with the current culture; if that text is missing or cannot be parsed, the
            // date is left as it was.
            if ((!request.date.HasValue || request.date.Value.value == default(DateTime))
                && DateTime.TryParse(externalSync.Data.Root?.Element("str_invoice_date")?.Value, out var invoiceDate))
            {
                request.date = new Value<DateTime>(invoiceDate);
            }

            return request;
        }

        /// <summary>
        /// Releases only when the row is Finalized and CreateVerificationOnFinalized is on.
        /// Otherwise it returns null, which adds no note. A failed release throws and ends the
        /// export.
        /// </summary>
        private string? ReleaseIfFinalized(int status, string documentType, string number, int supplierInvoiceId)
        {
            if (status != (int)SupplierInvoiceStatus.Finalized || !_config.CreateVerificationOnFinalized)
            {
                return null;
            }

            _steps.Release(documentType, number, supplierInvoiceId);

            return "Released";
        }

        /// <summary>
        /// Upload failures of any kind are logged and returned as a note, so the PDF never fails
        /// the export; success returns null.
        /// </summary>
        private string? UploadAttachment(Endpoint endpoint, IExternalSyncModelResult externalSync, int vismaNumber, string documentType)
        {
            try
            {
                var attachment = _steps.CreateAttachment(externalSync, vismaNumber, documentType);

                _client.UploadAttachment(endpoint, attachment).GetAwaiter().GetResult();

                return null;
            }
            catch (Exception ex)
            {
                _logger?.LogWarning(ex, "Visma.net export: the PDF of supplierinvoice {SupplierInvoiceId} was not uploaded", externalSync.WriteBackId);

                return "PDF not uploaded: " + ex.Message;
            }
        }

        /// <summary>
        /// A Visma.net supplier invoice counts as released unless its status is Hold or Balanced.
        /// </summary>
        public static bool IsReleased(ApiClient.Import.SupplierInvoice invoice)
        {
            // A null or empty status matches neither value, so it counts as released.
            return !string.Equals(invoice.status, "Hold", StringComparison.OrdinalIgnoreCase)
                && !string.Equals(invoice.status, "Balanced", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Maps Invoice to DebitAdj and back, ignoring case; any other type gives null, which shows
        /// as empty text in the message in Send.
        /// </summary>
        public static string? OtherDocumentType(string documentType)
        {
            if (string.Equals(documentType, "Invoice", StringComparison.OrdinalIgnoreCase))
            {
                return "DebitAdj";
            }

            if (string.Equals(documentType, "DebitAdj", StringComparison.OrdinalIgnoreCase))
            {
                return "Invoice";
            }

            return null;
        }

        private static string ReleasedNote(ApiClient.Import.SupplierInvoice invoice)
        {
            return $"Skipped: the supplier invoice {invoice.DocumentType} {invoice.referenceNumber} has the status {(string.IsNullOrEmpty(invoice.status) ? "(empty)" : invoice.status)} in Visma.net. A released invoice is not changed.";
        }

        private static string VismaDocumentType(IExternalSyncModelResult externalSync)
        {
            // The comparison is case-sensitive, so "f" gives DebitAdj.
            return externalSync.Data.Root?.Element("str_type_of_invoice")?.Value == "F" ? "Invoice" : "DebitAdj";
        }

        /// <summary>
        /// Throws when the row has no XML root; a missing or non-numeric int_status gives null,
        /// which IsReadyForExport rejects.
        /// </summary>
        private static int? GetStatus(IExternalSyncModelResult externalSync)
        {
            var root = externalSync.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

            return int.TryParse(root.Element("int_status")?.Value, out var status) ? status : null;
        }

        private static bool IsReadyForExport(int? status)
        {
            return status.HasValue
                && status != (int)SupplierInvoiceStatus.None
                && status != (int)SupplierInvoiceStatus.Registered
                && status != (int)SupplierInvoiceStatus.Deleted;
        }
    }
}
