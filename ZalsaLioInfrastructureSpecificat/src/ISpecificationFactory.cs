/*
 * Contract for a factory that reports which specification name it handles and builds the matching
 * provider.
 */
namespace ZalsaLio.Infrastructure.Specifications
{
    public interface ISpecificationFactory
    {
        bool AppliesTo<TModel, TEntity>(string specification);

        ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model);
    }
}
