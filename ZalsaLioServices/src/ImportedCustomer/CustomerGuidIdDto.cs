/*
 * Read-only view that exposes a customer's company id and customer number straight from the
 * wrapped model, reading the model anew on each property access.
 */
using ZalsaLio.Core.Infrastructure.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedCustomer;

namespace ZalsaLio.Services.ImportedCustomer
{
    public class CustomerGuidIdDto : ICustomerGuidIdDto
    {
        private readonly ICustomerGuidIdModel _model;

        public int CompanyId { get { return _model.CompanyId; } }

        public string CustomerNumber { get { return _model.CustomerNumber; } }

        public CustomerGuidIdDto(ICustomerGuidIdModel model)
        {
            _model = model;
        }
    }
}
