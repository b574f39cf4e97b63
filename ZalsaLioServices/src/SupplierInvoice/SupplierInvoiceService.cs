/*
 * Service-layer facade over the supplier invoice repository and the imported supplier repository.
 * Most methods wrap a service model in an infrastructure DTO, or wrap a repository result in a
 * response type, around a single repository call. Add alone takes two steps, resolving a supplier
 * before inserting. No state is kept between calls beyond the injected dependencies.
 */
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class SupplierInvoiceService : ISupplierInvoiceService
    {
        private readonly IReferenceSegmentParserStrategy _strategy;
        private readonly ISupplierInvoiceRepository _supplierInvoiceRepository;
        private readonly IImportedSupplierRepository _supplierRepository;

        public SupplierInvoiceService(IReferenceSegmentParserStrategy strategy, ISupplierInvoiceRepository supplierInvoiceRepository, IImportedSupplierRepository supplierRepository)
        {
            this._strategy = strategy;
            this._supplierInvoiceRepository = supplierInvoiceRepository;
            this._supplierRepository = supplierRepository;
        }

        public void UpdateStatus(IUpdateStatusModel updateStatus)
        {
            this._supplierInvoiceRepository.UpdateStatus(new UpdateStatusDto(updateStatus));
        }

        public void UpdateDocumentNumber(IUpdateDocumentNumberModel updateDocumentNumber)
        {
            this._supplierInvoiceRepository.UpdateDocumentNumber(new UpdateDocumentNumberDto(updateDocumentNumber));
        }

        public void Add(ISupplierInvoiceModel model)
        {
            // The supplier lookup must run first because its result feeds the SupplierInvoiceDto.
            // If the lookup returns null, the invoice is stored with an empty supplier number and
            // name.
            var supplier = this._supplierRepository.FindSuitableSupplier(new SupplierFinderDto(model));
            this._supplierInvoiceRepository.Add(new SupplierInvoiceDto(model, model.ReferenceSegments, supplier));
        }

        public ISupplierInvoiceModelResponse Get(int supplierInvoiceId)
        {
            // Wraps the repository result without checking it. If that result is null, the failure
            // appears only on the first property read of the response.
            return new SupplierInvoiceModelResult(this._supplierInvoiceRepository.Get(supplierInvoiceId));
        }

        public byte[] GetBlob(int supplierInvoiceId)
        {
            return this._supplierInvoiceRepository.GetBlob(supplierInvoiceId);
        }

        public void SetExportError(int id, string message)
        {
            this._supplierInvoiceRepository.SetExportError(id, message);
        }

        /// <summary>
        /// Passes the rate on unchanged; any calculation of the local sum happens in the
        /// repository.
        /// </summary>
        public void SetLocalSum(int supplierInvoiceId, decimal rate)
        {
            this._supplierInvoiceRepository.SetLocalSum(supplierInvoiceId, rate);
        }

        public ISupplierInvoiceAttachmentModelResponse GetAttachment(int supplierInvoiceId)
        {
            return new SupplierInvoiceAttachmentModelResult(this._supplierInvoiceRepository.GetAttachment(supplierInvoiceId));
        }

        public void CreateExistingSupplierInvoiceArticleLines()
        {
            this._supplierInvoiceRepository.CreateExistingSupplierInvoiceArticleLines();
        }
    }
}
