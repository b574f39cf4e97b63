/*
 * Creates a supplier invoice in Visma.net in one step, but only once the model's int_status is
 * "3". It builds the request from the model's XML with the company's sub accounts, posts it, and
 * keeps the returned number. It then checks VAT and stores the local sum through
 * SupplierInvoiceExportSteps. When the number is numeric, it uploads the attachment, writes the
 * number back and, if configured, releases the invoice. The whole sequence runs again once, after
 * a store reset, when a VismaNetSubAccountException occurs.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Extensions.String.ToInt;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class CreateSupplierInvoiceExport
    {
        private readonly ExportConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        /// <summary>
        /// Built from the same config, client and service as this class, so the steps use the same
        /// API client instance as the post below.
        /// </summary>
        private readonly SupplierInvoiceExportSteps _steps;

        public CreateSupplierInvoiceExport(ExportConfig config, IVismaNetApiClient client, ISupplierInvoiceService supplierInvoiceService, ILogger<CreateSupplierInvoiceExport> logger)
        {
            _config = config;
            _client = client;
            _supplierInvoiceService = supplierInvoiceService;
            _steps = new SupplierInvoiceExportSteps(config, client, supplierInvoiceService, logger);
        }

        public IExternalSyncExportResult Execute(IExternalSyncModelResult externalSync)
        {
            // Parameter 17 = 0 flow: the supplier invoice is created in Visma.net in a single
            // step, once it has status 3.
            if (!HasStatusFinalized(externalSync))
            {
                // Returned before any API call, so nothing is posted for an invoice that has not
                // reached status "3".
                return new NotReadyForExportResult();
            }

            // Declared outside the loop so the return after the loop sees the values from the
            // attempt that completed.
            SupplierInvoiceRequest supplierInvoice = null;
            string supplierInvoiceNumber = null;
            string localCurrencyRate = null;
            bool retry = true;
            // Counts attempts; from the second attempt on, the sub account store is reset for this
            // config before the sub accounts are fetched again.
            int nrConfigInitializations = 0;

            // The post is retried once with fresh sub accounts if getting the sub accounts or
            // creating the request fails.
            do
            {
                try
                {
                    nrConfigInitializations++;
                    if (nrConfigInitializations > 1)
                    {
                        MelroroSubAccountStore.Reset(_config);
                    }

                    var subAccounts = MelroroSubAccountStore.GetSubAccountsForCompany(_config, _client);
                    supplierInvoice = externalSync.CreateSupplierInvoiceRequest(subAccounts);
                    var createInvoiceEndpoint = new Endpoint(_config.Url, "v1/supplierinvoice");

                    // Blocking with GetAwaiter().GetResult() rethrows the task's own exception
                    // rather than an AggregateException, so the typed catch below and the
                    // factory's catches can match it.
                    supplierInvoiceNumber = _client.Post(createInvoiceEndpoint, supplierInvoice).GetAwaiter().GetResult();
                    // Keeps only the text after the slash in the returned value; that text is the
                    // invoice number parsed into lid below.
                    supplierInvoiceNumber = SupplierInvoiceExportSteps.GetSubstringAfterSlash(supplierInvoiceNumber);

                    // A request with no invoiceLines counts as 0 lines; the returned text ends up
                    // in the result's DebugData.
                    localCurrencyRate = _steps.CheckVatAndStoreLocalSum(
                        externalSync,
                        supplierInvoice.documentType.value,
                        supplierInvoiceNumber,
                        supplierInvoice.invoiceLines?.Length ?? 0);

                    // The invoice already exists in Visma.net at this point; a non-numeric number
                    // only skips the attachment, the writeback and the release.
                    if (!int.TryParse(supplierInvoiceNumber, out var lid))
                    {
                        // No lid, cannot create attachments.
                        return new CreatedSupplierInvoice(supplierInvoice, supplierInvoiceNumber, localCurrencyRate);
                    }

                    var attachment = _steps.CreateAttachment(externalSync, lid, supplierInvoice.documentType.value);
                    // The attachment goes to the same endpoint used to create the invoice.
                    _client.UploadAttachment(createInvoiceEndpoint, attachment);

                    // Writeback: the assigned Visma.net number is stored on the supplier invoice.
                    _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(
                        StringToInt.ToInt(externalSync.WriteBackId, 0),
                        lid));

                    // Release the supplier invoice, based on the CreateVerification parameter.
                    if (_config.CreateVerificationOnFinalized && HasStatusFinalized(externalSync))
                    {
                        _steps.Release(supplierInvoice.documentType.value, supplierInvoiceNumber, lid);
                    }

                    // Cleared only after every step above succeeded, so a caught exception leaves
                    // the loop running.
                    retry = false;
                }
                // Retry once if getting the sub accounts failed.
                catch (VismaNetSubAccountException)
                {
                    // The first failure is swallowed and the loop repeats; the second is rethrown,
                    // so there are at most two attempts. Any other exception leaves the method at
                    // once.
                    if (nrConfigInitializations == 2)
                    {
                        throw;
                    }
                }
            } while (retry && nrConfigInitializations < 3);

            // Reached only after an attempt completed without the early return above.
            return new CreatedSupplierInvoice(supplierInvoice, supplierInvoiceNumber, localCurrencyRate);
        }

        private static bool HasStatusFinalized(IExternalSyncModelResult model)
        {
            // A model with no root element throws; a missing int_status element gives false.
            var root = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
            return root.Element("int_status")?.Value == "3";
        }
    }
}
