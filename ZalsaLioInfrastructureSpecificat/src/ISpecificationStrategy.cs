/*
 * Contract that turns a specification name and a model into a provider for an entity type.
 */
namespace ZalsaLio.Infrastructure.Specifications
{
    public interface ISpecificationStrategy
    {
        ISpecificationProvider<TEntity> Create<TModel, TEntity>(string specification, TModel model);
    }
}
