/*
 * Customer import operations delegated to one repository. Imports and Guid lookups wrap the
 * caller's model in a DTO, while deletion and disabling pass plain values straight through. Each
 * boolean or Guid result is the repository's, returned unchanged.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedCustomer;

namespace ZalsaLio.Services.ImportedCustomer
{
    public class ImportedCustomerService : IImportedCustomerService
    {
        private readonly IImportedCustomerRepository _importedCustomerRepository;

        public ImportedCustomerService(IImportedCustomerRepository importedCustomerRepository)
        {
            _importedCustomerRepository = importedCustomerRepository;
        }


        public void DeleteAll(int companyId)
        {
            _importedCustomerRepository.DeleteAll(companyId);
        }

        public Guid? GetGuidId(ICustomerGuidIdModel model)
        {
            return _importedCustomerRepository.GetGuidId(new CustomerGuidIdDto(model));
        }

        /// <summary>
        /// companyId may be null; it is forwarded as is, with no check on the customer number
        /// either.
        /// </summary>
        public bool DisableCustomer(string customerNo, int? companyId)
        {
            return _importedCustomerRepository.DisableCustomer(customerNo, companyId);
        }

        public bool Import(IImportedCustomerModel model)
        {
            return _importedCustomerRepository.Import(new ImportedCustomerDto(model));
        }
    }
}
