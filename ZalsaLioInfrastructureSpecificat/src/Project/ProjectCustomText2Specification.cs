/*
 * Builds a predicate, as an expression tree, for projects whose custom text field 2 and company
 * equal the stored values.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Project
{
    public class ProjectCustomText2Specification : ISpecificationProvider<EntityFramework.project>
    {
        private readonly string _customtext;
        private readonly int _company;

        public ProjectCustomText2Specification(string customtext, int company)
        {
            this._customtext = customtext;
            this._company = company;
        }

        public Expression<Func<EntityFramework.project, bool>> Criteria()
        {
            // For ("K", 6), projects with str_customtext2 "K" in company 6 match; those in other
            // companies do not.
            return project => project.str_customtext2 == this._customtext && project.int_company == this._company;
        }
    }
}
