using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Salesman
{
    /// <summary>
    /// Contract to implement if a technique should be applied, when MatchSalesman is called.
    /// </summary>
    public interface ISalesmanSpecificationFactory
    {
        /// <summary>
        /// Specify what kind of SalesmanSpecification this provider is able to handle.
        /// </summary>
        /// <param name="salesmanSpecification">SalesmanSpecification.</param>
        bool AppliesTo(SalesmanSpecification salesmanSpecification);

        /// <summary>
        /// Returns current providers
        /// </summary>
        ISalesmanSpecificationProvider Create();
    }
}
