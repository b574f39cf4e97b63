/*
 * Maps the Import salesman specification to the ImportByEmployeeNumber filter; the strategy asks
 * AppliesTo first and calls Create only on the factory that matches.
 */
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Infrastructure.Salesman;

namespace ZalsaLio.Infrastructure.SharedKernel.Specifications.Salesman
{
    public class ImportByEmployeeNumberFactory : ISalesmanSpecificationFactory
    {
        public bool AppliesTo(SalesmanSpecification salesmanSpecification)
        {
            return salesmanSpecification == SalesmanSpecification.Import;
        }

        public ISalesmanSpecificationProvider Create()
        {
            return new ImportByEmployeeNumber();
        }
    }
}
