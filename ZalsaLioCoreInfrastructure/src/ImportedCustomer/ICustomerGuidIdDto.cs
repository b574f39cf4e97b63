/*
 * Looks up an imported customer's guid by company id and customer number.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedCustomer
{
    public interface ICustomerGuidIdDto
    {
        int CompanyId { get; }
        string CustomerNumber { get; }
    }
}
