/*
 * Maps workorder_ property names to Workorder entity members for BaseDynamicQueryable: an
 * exact-match switch hands each query a typed member selector and returns the predicate built from
 * it. CreateImmutable gives the base a fresh copy on each Where call.
 */
using System.Linq.Expressions;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.Core.Types.Enums;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure.DynamicQuery.Workorder
{
    public class WorkorderDynamicQueryable : BaseDynamicQueryable<EntityFramework.Workorder>
    {
        public WorkorderDynamicQueryable(IQueryable<EntityFramework.Workorder> queryable) : base(queryable)
        {
        }

        protected override BaseDynamicQueryable<EntityFramework.Workorder> CreateImmutable(IQueryable<EntityFramework.Workorder> queryable)
        {
            return new WorkorderDynamicQueryable(queryable);
        }

        /// <summary>
        /// Each case passes the member's own type to CreateExpression: string, DateTime?, int?,
        /// plain int for Id, or the nullable WorkorderStatus enum.
        /// </summary>
        protected override Expression<System.Func<EntityFramework.Workorder, bool>> GetDynamicQuery(IDynamicQuery query)
        {
            switch (query.PropertyName)
            {
                // These names do not echo a member prefix; workorder_company, for example, selects
                // CompanyId.
                case "workorder_externalsystem":
                    return query.CreateExpression<EntityFramework.Workorder, string>(x => x.ExternalSystem);
                case "workorder_modified":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<System.DateTime>>(x => x.Modified);
                case "workorder_ordertype":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.OrderType);
                case "workorder_company":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.CompanyId);
                // project0 through project2 are three separate nullable int members, each with its
                // own case.
                case "workorder_project0":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.Project0);
                case "workorder_project1":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.Project1);
                case "workorder_project2":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.Project2);
                // Only custom4 and custom7 are mapped; any other workorder_customN name falls
                // through to the default case and throws.
                case "workorder_custom4":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.Custom4);
                case "workorder_custom7":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<int>>(x => x.Custom7);
                case "workorder_workingsite":
                    return query.CreateExpression<EntityFramework.Workorder, string>(x => x.WorkingSite);
                // Id is the one non-nullable member here, so its case passes int rather than int?.
                case "workorder_id":
                    return query.CreateExpression<EntityFramework.Workorder, int>(x => x.Id);
                case "workorder_externalreference":
                    return query.CreateExpression<EntityFramework.Workorder, string>(x => x.ExternalReference);
                case "workorder_status":
                    return query.CreateExpression<EntityFramework.Workorder, System.Nullable<WorkorderStatus>>(x => x.Status);
                // The exception message is only the property name, without the class name the
                // salesman mapping adds.
                default:
                    throw new System.NotImplementedException(query.PropertyName);
            }
        }
    }
}
