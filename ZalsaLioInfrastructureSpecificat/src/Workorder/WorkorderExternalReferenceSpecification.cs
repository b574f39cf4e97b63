/*
 * Selects workorders by external system, external reference and company, returning an always-false
 * predicate when any input is missing or invalid.
 */
using System;
using System.Linq.Expressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Specifications.Workorder
{
    public class WorkorderExternalReferenceSpecification : ISpecificationProvider<EntityFramework.Workorder>
    {
        private readonly string _externalSystem;
        private readonly string _externalReference;
        private readonly int _company;

        public WorkorderExternalReferenceSpecification(string externalSystem, string externalReference, int company)
        {
            this._externalSystem = externalSystem;
            this._externalReference = externalReference;
            this._company = company;
        }

        public Expression<Func<EntityFramework.Workorder, bool>> Criteria()
        {
            // The guards run in order, and any one of them alone makes the query match no
            // workorder.
            if (string.IsNullOrEmpty(_externalReference))
            {
                return workorder => false;
            }
            if (string.IsNullOrEmpty(_externalSystem))
            {
                return workorder => false;
            }
            if (_company < 1)
            {
                return workorder => false;
            }

            // Reached only when both strings are non-empty and company is 1 or above; ("ERP",
            // "R-7", 3) keeps workorders with exactly those three values, while ("ERP", "", 3)
            // matches none.
            return workorder => workorder.ExternalSystem == _externalSystem && workorder.ExternalReference == _externalReference && workorder.CompanyId == _company;
        }
    }
}
