/*
 * Returns true only for TModel exactly IWorkorderImportDto, TEntity the Salesman entity and the
 * case-sensitive key "salesman_employeenumber". Create then turns the DTO's Salesman value into an
 * employee-number specification.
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
public class SalesmanEmployeeNumber : ISpecificationFactory
{
    /// <inheritdoc />
    public bool AppliesTo<TModel, TEntity>(string specification)
        => typeof(TModel) == typeof(IWorkorderImportDto)
           && typeof(TEntity) == typeof(ZalsaLio.EntityFramework.Salesman)
           && specification == "salesman_employeenumber";

    /// <inheritdoc />
    public ISpecificationProvider<TEntity> Create<TModel, TEntity>(TModel model)
    {
        if (model is IWorkorderImportDto dto)
        {
            // Passes only the Salesman value, with null as the fallback, and no company id. The
            // as-cast yields null rather than throwing if the result is not a provider for
            // TEntity.
            return new SalesmanEmployeeNumberSpecification(dto.Salesman.GetValueOrDefault(null)) as ISpecificationProvider<TEntity>;
        }

        // A null model or any non-DTO type ends here.
        throw new NotSupportedException();
    }
}
