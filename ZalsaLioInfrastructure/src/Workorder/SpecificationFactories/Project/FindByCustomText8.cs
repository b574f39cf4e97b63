/*
 * Supplies the CustomText8 project lookup for work order imports under the key
 * project_customtext8.
 */
namespace ZalsaLio.Infrastructure.Workorder.SpecificationFactories.Project;

using System;
using Core.Infrastructure.Workorder;
using EntityFramework;
using Specifications;
using Specifications.Project;

/// <summary>
/// Find project by CustomText8
/// </summary>
public class FindByCustomText8 : ISpecificationFactory
{
    /// <summary>
    /// TModel must be exactly IWorkorderImportDto and TEntity exactly project, with a
    /// case-sensitive match on the key.
    /// </summary>
    public bool AppliesTo<TModel, TEntity>(string specification)
    {
        return typeof(TModel) == typeof(IWorkorderImportDto)
            && typeof(TEntity) == typeof(project)
            && specification == "project_customtext8";
    }

    /// <summary>
    /// A model of any other kind throws NotSupportedException. The as cast yields null if the
    /// specification does not implement ISpecificationProvider&lt;TEntity&gt;.
    /// </summary>
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is not IWorkorderImportDto dto)
        {
            throw new NotSupportedException();
        }

        return new ProjectCustomText8Specification(dto.ProjectNumber.GetValueOrDefault(null), dto.CompanyId) as ISpecificationProvider<TEntity>;
    }
}
