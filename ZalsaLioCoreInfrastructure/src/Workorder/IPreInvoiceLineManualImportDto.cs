/*
 * Describes one pre-invoice line for a manual import, reached through
 * IWorkorderImportDto.PreInvoiceLineManualImportDtos. Each column is an IModelValueMappingField
 * typed to its target value: text for the article number, names and date, nullable decimals for
 * quantity and amounts, and nullable integers for the coded fields. Because the numeric type
 * arguments are nullable, those columns can carry null.
 */
using ZalsaLio.Core.Types.Models;
using ZalsaLio.Core.Types.ModelValueMapping;
using System;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IPreInvoiceLineManualImportDto
    {
        /// <summary>
        /// Date is mapped as text rather than a DateTime, unlike Start in IWorkorderImportDto.
        /// </summary>
        IModelValueMappingField<string> Date { get; }
        IModelValueMappingField<string> ArticleNo { get; }
        IModelValueMappingField<string> Name { get; }
        IModelValueMappingField<Decimal?> Quantity { get; }
        IModelValueMappingField<string> UnitName { get; }
        IModelValueMappingField<int?> Unit { get; }
        IModelValueMappingField<Decimal?> Price { get; }
        IModelValueMappingField<Decimal?> PriceBuy { get; }
        IModelValueMappingField<Decimal?> Discount { get; }
        IModelValueMappingField<int?> Exclude { get; }
        IModelValueMappingField<int?> Flags { get; }
        IModelValueMappingField<int?> NoCost { get; }
        IModelValueMappingField<int?> SummaryExtra { get; }
        IModelValueMappingField<int?> ProductType { get; }
        IModelValueMappingField<int?> Supplier { get; }
        IModelValueMappingField<string> ImportedArticleNo { get; }
        IModelValueMappingField<string> ImportedName { get;  }
    }
}
