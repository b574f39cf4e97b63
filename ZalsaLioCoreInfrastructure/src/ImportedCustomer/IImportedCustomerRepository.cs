/*
 * Imports customers, disables one customer by number and nullable company, deletes a company's
 * customers, and looks up a customer guid.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedCustomer
{
    public interface IImportedCustomerRepository
    {
        bool DisableCustomer(string customerNo, int? companyId);
        bool Import(IImportedCustomerDto importCustomerDto);
        void DeleteAll(int companyId);
        Guid? GetGuidId(ICustomerGuidIdDto dto);
    }
}
