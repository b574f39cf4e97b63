/*
 * Finds a work order import's project by its three project segments and the company id.
 */
namespace ZalsaLio.Infrastructure.Workorder.SpecificationFactories.Project;

using System;
using Core.Infrastructure.Workorder;
using EntityFramework;
using Specifications;
using Specifications.Project;

/// <summary>
/// Find project by project segments
/// </summary>
public class FindByProjectSegments : ISpecificationFactory
{
    /// <summary>
    /// Either of the two keys selects this factory, and only when TModel is exactly
    /// IWorkorderImportDto and TEntity exactly project.
    /// </summary>
    public bool AppliesTo<TModel, TEntity>(string specification)
    {
        return typeof(TModel) == typeof(IWorkorderImportDto)
            && typeof(TEntity) == typeof(project)
            && (specification == "workorder_str_project" || specification == "project_str_project");
    }

    /// <summary>
    /// Any other model throws NotSupportedException. The as cast gives null if the specification
    /// does not fit TEntity.
    /// </summary>
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is not IWorkorderImportDto dto)
        {
            throw new NotSupportedException();
        }

        // A null Project passes null for all three segments instead of throwing.
        return new ProjectSegmentsSpecification(dto.Project?.Project0, dto.Project?.Project1, dto.Project?.Project2, dto.CompanyId) as ISpecificationProvider<TEntity>;
    }
}
