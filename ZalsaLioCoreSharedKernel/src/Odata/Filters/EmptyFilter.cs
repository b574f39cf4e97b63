/*
 * A fragment with empty text, which ODataFilter skips when joining.
 */
namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class EmptyFilter<TModel> : FilterBase<TModel>
    {
        public EmptyFilter() : base(string.Empty) { }
    }
}
