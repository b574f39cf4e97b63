/*
 * Returns true only for TModel exactly IWorkorderImportDto, TEntity the project entity and the key
 * "project_customtext14", compared case-sensitively. Create then turns the DTO into a
 * ProjectCustomText14Specification.
 */
namespace ZalsaLio.Infrastructure.Workorder.SpecificationFactories.Project;

using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.Specifications;
using ZalsaLio.Infrastructure.Specifications.Project;

/// <summary>
/// Specification factory.
/// </summary>
public class FindByCustomText14 : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.project)
           && specification == "project_customtext14";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Passes ProjectNumber, with null as the fallback, plus CompanyId. The as-cast yields
            // null rather than throwing if the result is not a provider for TEntity.
            return new ProjectCustomText14Specification(dto.ProjectNumber.GetValueOrDefault(null), dto.CompanyId) as ISpecificationProvider<TEntity>;
        }

        // A null model fails the type test too, so it lands here along with non-DTO models.
        throw new NotSupportedException();
    }
}
