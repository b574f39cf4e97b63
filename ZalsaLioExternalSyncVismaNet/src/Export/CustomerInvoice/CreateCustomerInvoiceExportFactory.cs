/*
 * Runs the customer-invoice create export for invoice models that are not updates, and records any
 * failure against the pre-invoice before rethrowing it. Each call builds its own ExportConfig and
 * VismaNetApiClient from the given config. It hands them, with the three services, to a new
 * CreateCustomerInvoiceExport and returns that object's result. Whenever an error is recorded, the
 * sync model's write-back id is parsed as the pre-invoice id.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Export.CustomerInvoice
{
    public class CreateCustomerInvoiceExportFactory : BaseExport
    {
        private readonly IPreInvoiceService _preInvoiceService;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly IAttachmentService _attachmentService;

        public CreateCustomerInvoiceExportFactory(
            IPreInvoiceService preInvoiceService,
            ISupplierInvoiceService supplierInvoiceService,
            IAttachmentService attachmentService
            )
        {
            _preInvoiceService = preInvoiceService;
            _supplierInvoiceService = supplierInvoiceService;
            _attachmentService = attachmentService;
        }
        
        protected override int ExternalSyncType { get; } = 376;

        public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.Invoice && !model.IsUpdate();

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig,
            IExternalSyncModelResult externalSync)
        {
            // Config and client are created outside the try block, so a failure while constructing
            // them is not recorded as an export error.
            var exportConfig = new ExportConfig(externalSyncConfig);

            var apiClient = new VismaNetApiClient(exportConfig);

            try
            {
                var vismaNetExport = new CreateCustomerInvoiceExport(exportConfig, apiClient, _preInvoiceService, _supplierInvoiceService, _attachmentService);
                return vismaNetExport.Execute(externalSync);
            }
            catch (VismaNetApiException e)
            {
                // The API's own response message is stored instead of the exception text, and the
                // exception is then wrapped.
                int preInvoiceId = int.Parse(externalSync.WriteBackId);
                _preInvoiceService.SetExportError(preInvoiceId, e.ApiResponseMessage);
                throw new Exception("CreateCustomerInvoiceExport failed.", e);
            }
            catch (VismaNetSubAccountException)
            {
                // Sub-account failures propagate unchanged and leave no export error on the
                // pre-invoice.
                throw;
            }
            catch (Exception e)
            {
                // Every other failure stores the messages of the whole exception chain, joined by
                // ConcatenateMessages.
                string exceptionMessage = e.ConcatenateMessages();
                int preInvoiceId = int.Parse(externalSync.WriteBackId);
                _preInvoiceService.SetExportError(preInvoiceId, exceptionMessage);
                throw new Exception("CreateCustomerInvoiceExport failed.", e);
            }
        }     
    }
}
