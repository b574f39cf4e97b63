/*
 * Walks the company's pending read backs and, for each customer invoice among them, finds the
 * API's recent invoices whose order number matches. Each match writes its invoice number onto the
 * pre invoice named by the write-back id, and the read back is then marked completed. Run drives
 * the loop and keeps each draft's failure apart from the others.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.ReadBackIds
{
    /// <summary>
    /// Checks the customer invoices of the last 30 days for pending read backs. If a matching invoice exists, the pre invoice is updated with its invoice number.
    /// </summary>
    public class ImportReadBackIdsIntegration : BaseExternalSync
    {
        private readonly ImportReadBackIdsConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IExternalSyncService _externalSyncService;
        private readonly IPreInvoiceService _preInvoiceService;

        public ImportReadBackIdsIntegration(ImportReadBackIdsConfig config,
                                            IBjornLundenApiClient client,
                                            IExternalSyncService externalSyncService,
                                            IPreInvoiceService preInvoiceService)
        {
            _config = config;
            _client = client;
            _externalSyncService = externalSyncService;
            _preInvoiceService = preInvoiceService;
        }

        public override IExternalSyncResult Run()
        {
            var drafteds = _externalSyncService.GetReadBacks(_config.CompanyId);
            var updated = false;

            foreach (var draft in drafteds)
            {
                // Each draft has its own try, so a failed lookup or update is logged against that
                // draft and the remaining drafts are still processed.
                try
                {
                    if (ImportedInvoiceUpdated(draft))
                    {
                        updated = true;
                    }
                }
                catch (Exception ex)
                {
                    _externalSyncService.Error(new ExternalSyncReadBackIdErrorModel(draft, ex));
                }
            }

            // Reports changes when at least one draft was updated, and no changes otherwise,
            // including when there were no drafts.
            return Completed(updated);
        }

        private bool ImportedInvoiceUpdated(ExternalSyncReadBack draft)
        {
            if (draft.ObjectType != ExternalSyncObjectType.CustomerInvoice)
            {
                return false;
            }

            // The window ends today and starts 30 days earlier, both written as yyyy-MM-dd; a
            // separate listing is requested for every draft.
            var endpoint = new Endpoint(_config.Url, $"customerinvoice/date/{DateTime.Now.AddDays(-30):yyyy-MM-dd}/{DateTime.Now:yyyy-MM-dd}");
            // .Result blocks until the listing arrives; a failed call throws, and Run catches it.
            var invoices = _client.List<InvoiceResponse>(endpoint).Result.Where(response => response.OrderNumber == draft.ReadBackId).ToList();

            if (!invoices.Any())
            {
                return false;
            }

            var imported = false;

            foreach (var invoice in invoices)
            {
                // The invoice number becomes the pre invoice's document number, and WriteBackId is
                // turned into the pre invoice id with ToInt(0).
                _preInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(invoice.InvoiceNumber, draft.WriteBackId.ToInt(0)));
                imported = true;
            }

            if (!imported)
            {
                return false;
            }

            // Reached only after at least one pre invoice was updated, so a draft without a
            // matching invoice is not marked completed.
            _externalSyncService.ReadBackCompleted(draft.ExternalSyncId);

            return true;
        }
    }
}
