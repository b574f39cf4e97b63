/*
 * Selects workorders by an exact custom text field 10 value in one company, and matches nothing
 * when either input is unusable.
 */
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Infrastructure.Specifications.Workorder
{
    public class WorkorderCustomText10Specification : ISpecificationProvider<EntityFramework.Workorder>
    {
        private readonly string _customtext10;
        private readonly int _company;

        public WorkorderCustomText10Specification(string customtext10, int company)
        {
            this._customtext10 = customtext10;
            this._company = company;
        }

        public Expression<Func<EntityFramework.Workorder, bool>> Criteria()
        {
            // A null or empty text returns a predicate that is always false, so no rows match
            // instead of blank ones.
            if (string.IsNullOrEmpty(_customtext10))
            {
                return workorder => false;
            }
            // Company 0 or a negative company also yields the always-false predicate.
            if (_company < 1)
            {
                return workorder => false;
            }

            // Reached only with non-empty text and company 1 or above; ("W", 2) keeps CustomText10
            // "W" in company 2.
            return workorder => workorder.CustomText10 == _customtext10 && workorder.CompanyId == _company;
        }
    }
}
