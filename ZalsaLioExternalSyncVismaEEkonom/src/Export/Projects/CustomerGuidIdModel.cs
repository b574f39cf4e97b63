/*
 * Immutable key that pairs a company id with a customer number, handed to the imported-customer
 * service to look up that customer's guid.
 */
using ZalsaLio.Core.Services.ImportedCustomer;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class CustomerGuidIdModel : ICustomerGuidIdModel
    {
        public int CompanyId { get; }
        public string CustomerNumber { get; }

        public CustomerGuidIdModel(int companyId, string customerNumber)
        {
            CompanyId = companyId;
            CustomerNumber = customerNumber;
        }
    }
}
