/*
 * Selects projects by an exact three-part segment key within one company, returning the test as an
 * expression tree.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Project
{
    public class ProjectSegmentsSpecification : ISpecificationProvider<EntityFramework.project>
    {
        /// <summary>
        /// The segment values are nullable, so a null here becomes part of the comparison instead
        /// of being skipped.
        /// </summary>
        private readonly int? _project0;
        private readonly int? _project1;
        private readonly int? _project2;
        private readonly int _company;

        public ProjectSegmentsSpecification(int? project0, int? project1, int? project2, int company)
        {
            this._project0 = project0;
            this._project1 = project1;
            this._project2 = project2;
            this._company = company;
        }

        public Expression<Func<EntityFramework.project, bool>> Criteria()
        {
            // All four tests must hold; compiled in memory, lifted equality lets a null segment
            // match only a null column, so (5, null, null, 1) needs segments 1 and 2 null.
            return project => project.int_project0 == _project0 && project.int_project1 == _project1
                           && project.int_project2 == _project2 && project.int_company == _company;
        }
    }
}
