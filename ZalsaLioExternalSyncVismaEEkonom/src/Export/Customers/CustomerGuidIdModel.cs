/*
 * Key of company id and customer number, passed to the imported customer service to look up that
 * customer's GUID.
 */
using ZalsaLio.Core.Services.ImportedCustomer;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Customers;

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
