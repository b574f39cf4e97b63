/*
 * Contract that returns a specification provider for a given specification value.
 */
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Salesman
{
    public interface ISalesmanSpecificationStrategy
    {
        ISalesmanSpecificationProvider Create(SalesmanSpecification salesmanSpecification);
    }
}
