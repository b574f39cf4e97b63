/*
 * Picks the salesman filter provider for a requested specification from the injected factories.
 */
using System.Linq;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Infrastructure.Salesman;

namespace ZalsaLio.Infrastructure.SharedKernel.Specifications
{
    public class SalesmanSpecificationStrategy : ISalesmanSpecificationStrategy
    {
        private readonly ISalesmanSpecificationFactory[] _factories;
        
        public SalesmanSpecificationStrategy(
            ISalesmanSpecificationFactory[] factories)
        {
            _factories = factories;
        }

        public ISalesmanSpecificationProvider Create(
            SalesmanSpecification salesmanSpecification)
        {
            // SingleOrDefault returns null when no factory applies and throws
            // InvalidOperationException if more than one does, so each specification must be
            // claimed by at most one factory.
            return _factories
                .SingleOrDefault(x => x.AppliesTo(salesmanSpecification))
                ?.Create();
        }
    }
}
