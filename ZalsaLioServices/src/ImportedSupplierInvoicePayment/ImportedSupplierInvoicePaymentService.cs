/*
 * Forwards imported supplier invoice payments to IImportedSupplierInvoicePaymentRepository. Import
 * wraps each model in a new ImportedSupplierInvoicePaymentDto, and DeleteAll passes the company id
 * through unchanged.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;

namespace ZalsaLio.Services.ImportedSupplierInvoicePayment
{
    public class ImportedSupplierInvoicePaymentService : IImportedSupplierInvoicePaymentService
    {
        private readonly IImportedSupplierInvoicePaymentRepository _repository;

        public ImportedSupplierInvoicePaymentService(IImportedSupplierInvoicePaymentRepository repository)
        {
            _repository = repository;
        }

        /// <summary>
        /// A fresh DTO is built per call, so one service instance can import any number of payments
        /// without shared state.
        /// </summary>
        public void Import(IImportedSupplierInvoicePaymentModel model)
        {
            _repository.Import(new ImportedSupplierInvoicePaymentDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }
    }
}
