/*
 * Returns true only when TModel is exactly IWorkorderImportDto, TEntity is the Workorder entity
 * and the key is "workorder_externalreference", compared case-sensitively. Create then combines
 * two DTO values and the company id into one specification.
 */
namespace ZalsaLio.Infrastructure.Workorder.SpecificationFactories.Workorder;

using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.Specifications;
using ZalsaLio.Infrastructure.Specifications.Workorder;

/// <summary>
/// Specification factory.
/// </summary>
public class WorkorderExternalReference : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.Workorder)
           && specification == "workorder_externalreference";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Passes ExternalSystem and ExternalReference, each falling back to null
            // independently, then CompanyId, in that argument order. The as-cast yields null
            // rather than an exception if TEntity does not fit.
            return new WorkorderExternalReferenceSpecification(dto.ExternalSystem.GetValueOrDefault(null), dto.ExternalReference.GetValueOrDefault(null), dto.CompanyId) as ISpecificationProvider<TEntity>;
        }

        // A null model fails the type test as well, so it ends here together with non-DTO models.
        throw new NotSupportedException();
    }
}
