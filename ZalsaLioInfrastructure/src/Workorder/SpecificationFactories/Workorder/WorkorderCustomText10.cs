/*
 * Returns true only for TModel exactly IWorkorderImportDto, TEntity the Workorder entity and the
 * case-sensitive key "workorder_customtext10". Create then turns the DTO into a
 * WorkorderCustomText10Specification.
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
public class WorkorderCustomText10 : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.Workorder)
           && specification == "workorder_customtext10";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Passes the DTO's own CustomText10, with null as the fallback, together with
            // CompanyId. The as-cast returns null instead of throwing when the result is not a
            // provider for TEntity.
            return new WorkorderCustomText10Specification(dto.CustomText10.GetValueOrDefault(null), dto.CompanyId) as ISpecificationProvider<TEntity>;
        }

        // Reached when the model is null or is not the import DTO.
        throw new NotSupportedException();
    }
}
