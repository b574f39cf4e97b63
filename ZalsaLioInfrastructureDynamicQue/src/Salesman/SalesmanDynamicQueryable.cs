/*
 * Maps the property name of each dynamic query to a Salesman entity member so BaseDynamicQueryable
 * can filter salesman queryables. GetDynamicQuery matches the name exactly against its cases,
 * hands the query a selector lambda typed to that member, and returns the predicate the query
 * builds from it. CreateImmutable lets the base class filter a fresh instance on each Where call.
 * A name with no case throws, and because the base builds every predicate before filtering, that
 * aborts the whole Where call.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Infrastructure.DynamicQuery.Salesman
{
    /// <summary>
    /// Closed over the Salesman entity; it adds only the name-to-member table and the copy factory
    /// to the base.
    /// </summary>
    public class SalesmanDynamicQueryable : BaseDynamicQueryable<ZalsaLio.EntityFramework.Salesman>
    {
        /// <summary>
        /// Takes the queryable to filter; the base stores it, and each Where call copies from it.
        /// </summary>
        public SalesmanDynamicQueryable(IQueryable<ZalsaLio.EntityFramework.Salesman> queryable) : base(queryable)
        {
        }

        /// <summary>
        /// Gives the base a new instance around the given queryable, so filters land on the copy
        /// and not on this object.
        /// </summary>
        protected override BaseDynamicQueryable<ZalsaLio.EntityFramework.Salesman> CreateImmutable(IQueryable<ZalsaLio.EntityFramework.Salesman> queryable)
        {
            return new SalesmanDynamicQueryable(queryable);
        }

        /// <summary>
        /// The type argument passed to CreateExpression must be the member's own type: string for
        /// the text members, int? for company and supervisor.
        /// </summary>
        protected override Expression<Func<ZalsaLio.EntityFramework.Salesman, bool>> GetDynamicQuery(IDynamicQuery query)
        {
            // A C# string switch is ordinal and case-sensitive, so a name such as "Salesman_name"
            // reaches the default case and throws.
            switch (query.PropertyName)
            {
                // Most case names are the member name with the salesman_ prefix in place of str_
                // or int_; for example salesman_name selects str_name.
                case "salesman_employeenumber":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_employeenumber);
                case "salesman_name":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_name);
                // Company is the first non-text member; its case passes int? as the member type to
                // match the nullable int_company property.
                case "salesman_company":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, int?>(x => x.int_company);
                // The thirty custom text cases map salesman_customtextN to str_customtextN with
                // the same N, 1 through 30; a 31st would need both a new case and that entity
                // member.
                case "salesman_customtext1":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext1);
                case "salesman_customtext2":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext2);
                case "salesman_customtext3":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext3);
                case "salesman_customtext4":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext4);
                case "salesman_customtext5":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext5);
                case "salesman_customtext6":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext6);
                case "salesman_customtext7":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext7);
                case "salesman_customtext8":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext8);
                case "salesman_customtext9":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext9);
                case "salesman_customtext10":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext10);
                case "salesman_customtext11":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext11);
                case "salesman_customtext12":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext12);
                case "salesman_customtext13":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext13);
                case "salesman_customtext14":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext14);
                case "salesman_customtext15":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext15);
                case "salesman_customtext16":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext16);
                case "salesman_customtext17":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext17);
                case "salesman_customtext18":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext18);
                case "salesman_customtext19":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext19);
                case "salesman_customtext20":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext20);
                case "salesman_customtext21":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext21);
                case "salesman_customtext22":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext22);
                case "salesman_customtext23":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext23);
                case "salesman_customtext24":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext24);
                case "salesman_customtext25":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext25);
                case "salesman_customtext26":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext26);
                case "salesman_customtext27":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext27);
                case "salesman_customtext28":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext28);
                case "salesman_customtext29":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext29);
                case "salesman_customtext30":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_customtext30);
                // This name breaks the prefix pattern: salesman_oauthidentity has no underscore,
                // yet it selects str_oauth_identity.
                case "salesman_oauthidentity":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_oauth_identity);
                // Supervisor, like company, passes int? as its member type.
                case "salesman_supervisor":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, int?>(x => x.int_supervisor);
                case "salesman_username":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_username);
                // Here the underscore in external_id carries over unchanged to str_external_id.
                case "salesman_external_id":
                    return query.CreateExpression<ZalsaLio.EntityFramework.Salesman, string>(x => x.str_external_id);
                // An unmapped name throws NotImplementedException naming the property and this
                // class; with the base's eager mapping, one bad name in the list fails the call
                // before any filter is applied.
                default:
                    throw new NotImplementedException("Dynamic query for " + query.PropertyName + " is not implemented in SalesmanDynamicQueryable");
            }
        }
    }
}
