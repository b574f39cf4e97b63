/*
 * Passes imported invoice payments to IImportedInvoicePaymentRepository: Import wraps each model
 * in an ImportedInvoicePaymentDto, and DeleteAll forwards the company id as given.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedInvoicePayment;
using ZalsaLio.Core.Services.ImportedInvoicePayment;

namespace ZalsaLio.Services.ImportedInvoicePayment
{
    public class ImportedInvoicePaymentService : IImportedInvoicePaymentService
    {
        private readonly IImportedInvoicePaymentRepository _repository;

        public ImportedInvoicePaymentService(IImportedInvoicePaymentRepository repository)
        {
            _repository = repository;
        }

        public void Import(IImportedInvoicePaymentModel model)
        {
            _repository.Import(new ImportedInvoicePaymentDto(model));
        }

        /// <summary>
        /// Takes a non-nullable company id, while the DTO's Company is int?, so a caller must
        /// supply a concrete value here.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }
    }
}
