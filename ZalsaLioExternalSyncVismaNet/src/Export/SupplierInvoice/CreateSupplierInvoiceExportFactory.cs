/*
 * Chooses and runs the supplier invoice export for models of type SupplierInvoice. Each call
 * builds its own ExportConfig and VismaNetApiClient from the given sync config. When
 * SendSupplierInvoiceOnArrival is set, the work goes to SendSupplierInvoiceExport; otherwise
 * CreateSupplierInvoiceExport runs, and updates are skipped. A failure records an export error on
 * the invoice, may change its status, and is rethrown wrapped in a new exception. Sub-account
 * exceptions pass through unchanged.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Services.SupplierInvoice;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class CreateSupplierInvoiceExportFactory : BaseExport
    {
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IExternalSyncService _externalSyncService;
        private readonly ILogger<CreateSupplierInvoiceExport> _logger;

        public CreateSupplierInvoiceExportFactory(ISupplierInvoiceService supplierInvoiceService, IExternalSyncService externalSyncService, ILogger<CreateSupplierInvoiceExport> logger)
        {
            _supplierInvoiceService = supplierInvoiceService;
            _externalSyncService = externalSyncService;
            _logger = logger;
        }

        protected override int ExternalSyncType => 376;

        public override bool AppliesTo(IExternalSyncModelResult model) =>
            model.ObjectType == ExternalSyncObjectType.SupplierInvoice;

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
        {
            // Built from each call's config, so no settings are kept between calls.
            var config = new ExportConfig(externalSyncConfig);

            // Parameter 17 (SendSupplierInvoiceOnArrival): changes of a supplier invoice are
            // only sent when the parameter is set.
            if (!config.SendSupplierInvoiceOnArrival && externalSync.IsUpdate())
            {
                // Returned before a client is built, so a skipped update makes no API call.
                return SentSupplierInvoice.Skipped(
                    "Skipped: parameter 17 is not 1, so the export does not send changes of a supplier invoice.");
            }

            var client = new VismaNetApiClient(config);

            try
            {
                if (config.SendSupplierInvoiceOnArrival)
                {
                    return new SendSupplierInvoiceExport(config, client, _supplierInvoiceService, _externalSyncService, _logger)
                        .Execute(externalSync);
                }

                // Parameter 17 = 0: create the supplier invoice in a single step.
                var export = new CreateSupplierInvoiceExport(config, client, _supplierInvoiceService, _logger);
                return export.Execute(externalSync);
            }
            catch (VismaNetApiException ex)
            {
                // With the parameter set, a missing API response message falls back to the
                // concatenated exception messages; without it, only the API message is stored,
                // which may be null.
                var message = config.SendSupplierInvoiceOnArrival
                    ? ex.ApiResponseMessage ?? ex.ConcatenateMessages()
                    : ex.ApiResponseMessage;

                SetError(config, externalSync, message);
                throw new Exception($"{nameof(CreateSupplierInvoiceExport)} failed.", ex);
            }
            catch (VismaNetSubAccountException)
            {
                // Rethrown as is, before the general catch, so no export error is recorded and the
                // status is left unchanged.
                throw;
            }
            catch (Exception ex)
            {
                // Any other failure, including a missing root or an empty row list, is recorded
                // with all nested exception messages.
                SetError(config, externalSync, ex.ConcatenateMessages());
                throw new Exception($"{nameof(CreateSupplierInvoiceExport)} failed.", ex);
            }
        }

        private void SetError(ExportConfig config, IExternalSyncModelResult externalSync, string message)
        {
            // WriteBackId must be an integer string; int.Parse throws on anything else.
            int supplierInvoiceId = int.Parse(externalSync.WriteBackId);
            _supplierInvoiceService.SetExportError(supplierInvoiceId, message);

            if (!config.SendSupplierInvoiceOnArrival)
            {
                // With parameter 17 off, every export error puts the invoice in Error status.
                _supplierInvoiceService.UpdateStatus(new UpdateStatus(supplierInvoiceId, SupplierInvoiceStatus.Error));
                return;
            }

            ZalsaLio.Core.Services.SupplierInvoice.ISupplierInvoiceModelResponse supplierInvoice;
            try
            {
                supplierInvoice = _supplierInvoiceService.Get(supplierInvoiceId);
            }
            catch (Exception ex)
            {
                // The export error is already stored; only the status change is given up when the
                // invoice cannot be read.
                _logger?.LogError(ex, "Visma.net export: could not read supplierinvoice {SupplierInvoiceId} to set the status after an export error", supplierInvoiceId);
                return;
            }

            // A null invoice gives null status and document number, which StatusAfterError maps to
            // no change.
            var status = StatusAfterError(supplierInvoice?.Status, supplierInvoice?.DocumentNo);
            if (status.HasValue)
            {
                _supplierInvoiceService.UpdateStatus(new UpdateStatus(supplierInvoiceId, status.Value));
            }
        }

        /// <summary>
        /// Parameter 17 = 1 status rule after an export error. Null means the invoice must not be changed.
        /// </summary>
        public static SupplierInvoiceStatus? StatusAfterError(int? status, int? documentNo)
        {
            // Status 2 without a document number.
            if (status == (int)SupplierInvoiceStatus.Saved && (documentNo ?? 0) == 0)
            {
                // Example: status Saved with documentNo null or 0 goes back to New.
                return SupplierInvoiceStatus.New;
            }

            if (status == (int)SupplierInvoiceStatus.Finalized)
            {
                return SupplierInvoiceStatus.Error;
            }

            // Example: Saved with documentNo 1234, or any other status, returns null and the
            // status is left as it is.
            return null;
        }
    }
}
