/*
 * Filters project rows to those whose custom text field 27 equals a text in one company, as an
 * expression-tree predicate.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Project
{
    public class ProjectCustomText27Specification : ISpecificationProvider<EntityFramework.project>
    {
        private readonly string _customtext;
        private readonly int _company;

        public ProjectCustomText27Specification(string customtext, int company)
        {
            this._customtext = customtext;
            this._company = company;
        }

        public Expression<Func<EntityFramework.project, bool>> Criteria()
        {
            // The readonly fields captured here are set once in the constructor, so each call
            // yields the same test.
            return project => project.str_customtext27 == this._customtext && project.int_company == this._company;
        }
    }
}
