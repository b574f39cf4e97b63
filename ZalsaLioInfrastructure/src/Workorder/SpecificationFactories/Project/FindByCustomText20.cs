/*
 * Returns true only when TModel is exactly IWorkorderImportDto, TEntity is the project entity and
 * the key equals "project_customtext20", compared case-sensitively. Create then builds a
 * ProjectCustomText20Specification from the DTO.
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
public class FindByCustomText20 : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.project)
           && specification == "project_customtext20";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Uses ProjectNumber, falling back to null, together with CompanyId. If TEntity does
            // not fit, the as-cast returns null rather than throwing.
            return new ProjectCustomText20Specification(dto.ProjectNumber.GetValueOrDefault(null), dto.CompanyId) as ISpecificationProvider<TEntity>;
        }

        // Thrown for a null model or for any model that is not the DTO.
        throw new NotSupportedException();
    }
}
