/*
 * Joins filter fragments into one OData $filter query option. And and Or append to this same
 * instance, and Build or the implicit string conversion produces the final text, or an empty
 * string when nothing was added.
 */
namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class ODataFilter<TModel>
    {
        private string _filterString = string.Empty;

        public ODataFilter(IFilterExpression<TModel> filter)
        {
            _filterString = filter.Filter;
        }

        /// <summary>
        /// Fragments are appended left to right without parentheses, so a.Or(b).And(c) gives "a or
        /// b and c", which OData reads as a or (b and c). The connector is left out when either
        /// side is blank, so empty filters drop out.
        /// </summary>
        public ODataFilter<TModel> And(IFilterExpression<TModel> filter)
        {
            var and = string.IsNullOrWhiteSpace(_filterString) ||
                      string.IsNullOrWhiteSpace(filter.Filter)
                ? string.Empty
                : " and ";

            _filterString += $"{and}{filter.Filter}";

            return this;
        }
        
        public ODataFilter<TModel> Or(IFilterExpression<TModel> filter)
        {
            var or = string.IsNullOrWhiteSpace(_filterString) ||
                     string.IsNullOrWhiteSpace(filter.Filter)
                ? string.Empty
                : " or ";

            _filterString += $"{or}{filter.Filter}";

            return this;
        }
        
        public static implicit operator string(ODataFilter<TModel> instance) => instance?.Build() ?? string.Empty;

        public string Build()
        {
            if (string.IsNullOrWhiteSpace(_filterString))
            {
                return string.Empty;
            }
            
            return $"$filter={_filterString}";
        }
    }
}
