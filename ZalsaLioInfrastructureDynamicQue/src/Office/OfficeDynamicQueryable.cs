/*
 * Lets office queries be filtered by name: OfficeDynamicQueryable turns the single key office_name
 * into a string predicate over str_name, and OfficeDynamicQueryableFactory recognises the office
 * element type and wraps a queryable in it.
 */
using System.Linq;
using ZalsaLio.Core.Types.DynamicQuery;
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.DynamicQuery.Office
{
    public class OfficeDynamicQueryable : BaseDynamicQueryable<ZalsaLio.EntityFramework.office>
    {
        public OfficeDynamicQueryable(IQueryable<ZalsaLio.EntityFramework.office> queryable) : base(queryable)
        {
        }

        protected override BaseDynamicQueryable<ZalsaLio.EntityFramework.office> CreateImmutable(IQueryable<ZalsaLio.EntityFramework.office> queryable)
        {
            return new OfficeDynamicQueryable(queryable);
        }

        protected override Expression<Func<ZalsaLio.EntityFramework.office, bool>> GetDynamicQuery(IDynamicQuery query)
        {
            switch (query.PropertyName)
            {
                case "office_name":
                    return query.CreateExpression((Expression<Func<office, string>>)((x) => x.str_name));
            }

            // Every key other than office_name throws here, including a null PropertyName.
            throw new NotImplementedException("Dynamic query for " + query.PropertyName + " is not implemented in OfficeDynamicQueryable");
        }
    }

    public class OfficeDynamicQueryableFactory : IDynamicQueryableFactory
    {
        public bool AppliesTo<T>()
        {
            // Exact type match, so a type derived from office gives false.
            return typeof(T) == typeof(ZalsaLio.EntityFramework.office);
        }

        public IDynamicQueryable<T> Create<T>(IQueryable<T> queryable)
        {
            // Call only after AppliesTo<T> is true; for any other T the inner cast gives null.
            return new OfficeDynamicQueryable(queryable as IQueryable<ZalsaLio.EntityFramework.office>) as IDynamicQueryable<T>;
        }
    }
}
