/*
 * Builds an OData gt comparison on a date property, or an empty filter when no usable date is
 * given.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Core.SharedKernel.Odata.Filters
{
    public class DateGreaterThan<TModel> : FilterBase<TModel>
    {
        private DateGreaterThan(string filter) : base(filter)
        {
            
        }

        public static FilterBase<TModel> Value<TMember>(Expression<Func<TModel, TMember>> nameFunc, DateTime? value)
        {
            // Null and default(DateTime) both return EmptyFilter, which ODataFilter joins without
            // adding a connector.
            if (value.HasValue && value.Value > new DateTime())
            {
                // The value is converted to UTC and written with two fractional-second digits and
                // a literal Z.
                return new DateGreaterThan<TModel>(GetName(nameFunc) + " gt " + value.Value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.ff'Z'"));
            }

            return new EmptyFilter<TModel>();
        }
    }
}
