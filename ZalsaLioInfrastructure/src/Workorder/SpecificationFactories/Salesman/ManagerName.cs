/*
 * Returns true only when TModel is exactly IWorkorderImportDto, TEntity is the Salesman entity and
 * the key is "workorder_manager", compared case-sensitively. Create then builds a name
 * specification from the DTO's Manager value.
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
public class ManagerName : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.Salesman)
           && specification == "workorder_manager";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Reuses SalesmanNameSpecification but feeds it Manager, with null as the fallback,
            // and passes no company id. The as-cast gives null if TEntity does not fit.
            return new SalesmanNameSpecification(dto.Manager.GetValueOrDefault(null)) as ISpecificationProvider<TEntity>;
        }

        // Reached when the model is null or is not the import DTO.
        throw new NotSupportedException();
    }
}
