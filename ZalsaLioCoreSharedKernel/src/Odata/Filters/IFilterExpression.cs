/*
 * Exposes a read-only Filter string, and TModel appears only as a type parameter.
 */
namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public interface IFilterExpression<TModel>
    {
        string Filter { get; }
    }
}
