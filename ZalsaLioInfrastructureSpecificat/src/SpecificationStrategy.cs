/*
 * Picks the first factory that accepts a specification name and asks it to build a provider from
 * the model.
 */
using System.Linq;

namespace ZalsaLio.Infrastructure.Specifications
{
    public class SpecificationStrategy : ISpecificationStrategy
    {
        private readonly ISpecificationFactory[] _factories;

        public SpecificationStrategy(ISpecificationFactory[] factories)
        {
            _factories = factories;
        }

        public ISpecificationProvider<TEntity> Create<TModel, TEntity>(string specification, TModel model)
        {
            // Factories are tried in array order and the first match wins; if none applies, the ?.
            // makes the result null.
            var factory = _factories.FirstOrDefault(x => x.AppliesTo<TModel, TEntity>(specification));
            return factory?.Create<TModel, TEntity>(model);
        }
    }
}
