/*
 * A mapping model that also carries an external reference string.
 */
namespace ZalsaLio.Core.Types.DynamicMapping
{
    public interface IDynamicMappingRootModel<TModel> : IDynamicMappingModel<TModel> where TModel : class
    {
        string ExternalReference { get; }
    }
}
