/*
 * Hands an imported batch of supplier fraud adapter records to the repository in a single call. It
 * does no filtering, validation or enumeration of its own, so the repository is the first to read
 * the sequence.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.SupplierFraud;
using ZalsaLio.Core.Services.SupplierFraud;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.Services.SupplierFraud
{
    public class SupplierFraudList : ISupplierFraudService
    {
        private readonly ISupplierFraudRepository _supplierFraudListRepository;

        public SupplierFraudList(ISupplierFraudRepository supplierFraudListRepository)
        {
            _supplierFraudListRepository = supplierFraudListRepository;
        }

        public void ImportSupplierFraud(IEnumerable<IImportSupplierFraudAdapter> data)
        {
            _supplierFraudListRepository.ImportSupplierFraud(data);
        }
    }
}
