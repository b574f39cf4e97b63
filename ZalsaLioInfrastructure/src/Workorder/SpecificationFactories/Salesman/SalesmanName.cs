/*
 * Returns true only when TModel is exactly IWorkorderImportDto, TEntity is the Salesman entity and
 * the key is "salesman_name", compared case-sensitively. Create then builds a name specification
 * from the DTO's Salesman value.
 */
namespace ZalsaLio.Infrastructure.Workorder.SpecificationFactories.Salesman;

using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.Specifications;
using ZalsaLio.Infrastructure.Specifications.Salesman;

/// <summary>
/// Specification factory.
/// </summary>
public class SalesmanName : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.Salesman)
           && specification == "salesman_name";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Uses the same Salesman value as the employee-number factory, with a null fallback
            // and no company id, but matches it as a name. The as-cast gives null if TEntity does
            // not fit.
            return new SalesmanNameSpecification(dto.Salesman.GetValueOrDefault(null)) as ISpecificationProvider<TEntity>;
        }

        // Thrown for a null model or for any type other than the DTO.
        throw new NotSupportedException();
    }
}
