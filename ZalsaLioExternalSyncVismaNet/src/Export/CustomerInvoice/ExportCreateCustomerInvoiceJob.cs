/*
 * Posts one customer invoice built from a sync model, writes the returned document number back to
 * the pre-invoice, then uploads the linked attachments to the new invoice. Sub-accounts come from
 * MelroroSubAccountStore, which Execute resets before a retry so that newly added sub-accounts are
 * fetched. The steps run in a fixed order: post, store the number, upload files. A failed upload
 * therefore still leaves the document number saved.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using System;
using System.Net.Http;
using System.Threading.Tasks;
using ZalsaLio.Core.Types.Extensions.Exception;

namespace ZalsaLio.ExternalSync.VismaNet.Export.CustomerInvoice
{
    public class CreateCustomerInvoiceExport
    {
        private readonly ExportConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IPreInvoiceService _preInvoiceService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IAttachmentService _attachmentService;

        public CreateCustomerInvoiceExport(
            ExportConfig config,
            IVismaNetApiClient client,
            IPreInvoiceService preInvoiceService,
            ISupplierInvoiceService supplierInvoiceService,
            IAttachmentService attachmentService)
        {
            _config = config;
            _client = client;
            _preInvoiceService = preInvoiceService;
            _supplierInvoiceService = supplierInvoiceService;
            _attachmentService = attachmentService;
        }
        
        public IExternalSyncExportResult Execute(IExternalSyncModelResult externalSync)
        {
            // request and documentNumber live outside the loop because the result is built from
            // the last successful attempt.
            CustomerInvoiceRequest request = null;
            int documentNumber = 0;
            bool isError = true;
            int iteration = 0;
            do
            {
                try
                {
                    iteration++;
                    if (iteration > 1)
                    {
                        MelroroSubAccountStore.Reset(_config); //Fetch vals again in case of new segments
                    }

                    var subAccounts = MelroroSubAccountStore.GetSubAccountsForCompany(_config, _client);
                    request = externalSync.CreateCustomerInvoiceRequest(subAccounts, _config.EnableFjkodSupport);
                    var endpoint = Endpoint.ExportCustomerInvoice(_config.Url);
                    // GetAwaiter().GetResult() blocks and rethrows the original exception rather
                    // than an AggregateException, so the typed catch blocks here and in the
                    // factory still match.
                    var responseBody = _client.Post(endpoint, request).GetAwaiter().GetResult();

                    // The response body is expected to be the bare number. It is parsed here, and
                    // the unparsed text is also passed to ExportAttachments to build the
                    // attachment endpoint.
                    documentNumber = int.Parse(responseBody);

                    _preInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel((documentNumber),
                        int.Parse(externalSync.WriteBackId)));
                    ExportAttachments(externalSync, responseBody).GetAwaiter().GetResult();

                    isError = false;
                }
                catch (VismaNetSubAccountException)
                {
                    // The first sub-account failure is swallowed and the loop retries after a
                    // reset. A second one, on iteration 2, is rethrown, so at most two attempts
                    // are made and the third pass is never reached by this path. Any other
                    // exception leaves the loop at once.
                    if (iteration == 2) //A new sub account has been added in Visma Net. Try again with a fresh list.
                    {
                        throw;
                    }
                }
            } while (isError && iteration < 3);

            return new CreatedCustomerInvoice(request, documentNumber);
        }

        private async Task ExportAttachments(IExternalSyncModelResult externalSync, string customerInvoiceNumber)
        {
            // Uploads run one at a time. Supplier invoice files are named from the supplier name
            // and invoice number. Other attachments keep their file name or fall back to
            // Attachment_{id}.pdf; for example, id 17 gives Attachment_17.pdf.
            var endpoint = Endpoint.ExportCustomerInvoiceAttachment(_config.Url, customerInvoiceNumber);
            var supplierInvoiceIds = externalSync.SupplierInvoiceIds();
            foreach (int supplierInvoiceId in supplierInvoiceIds)
            {
                var supplierInvoiceAttachment = _supplierInvoiceService.GetAttachment(supplierInvoiceId);
                await _client.UploadAttachment(endpoint, supplierInvoiceAttachment.Blob, $"{supplierInvoiceAttachment.SupplierName} {supplierInvoiceAttachment.InvoiceNumber}.pdf");
            }           
            var attachmentIds = externalSync.AttachmentIds();
            foreach (int attachmentId in attachmentIds)
            {
                var attachment = _attachmentService.Get(attachmentId);
                await _client.UploadAttachment(endpoint, attachment.Blob, attachment.FileName ?? $"Attachment_{attachmentId}.pdf");
            }
        }
    }
    
    /// <summary>
    /// The constructor's id argument becomes DocumentNumber, and writeBackId becomes InvoiceId.
    /// </summary>
    public class UpdateDocumentNumberModel : ZalsaLio.Core.Services.PreInvoice.IUpdateDocumentNumberModel
    {
        public UpdateDocumentNumberModel(int id, int writeBackId)
        {
            InvoiceId = writeBackId;
            DocumentNumber = id;
        }

        public int InvoiceId { get; }
        public int DocumentNumber { get; }
    }   
}
