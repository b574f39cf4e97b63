/*
 * One price, discount and coverage row for an article and customer in a company, with an optional
 * price list and start and end dates.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedDiscount
{
    public interface IImportedDiscountDto
    {
        int? Company { get; }
        string ArticleNumber { get; }
        string CustomerNumber { get; }
        decimal Price { get; }
        decimal Discount { get; }
        decimal Coverage { get; }
        int? NoDelete { get; }
        Guid? GuidId { get; }
        string PriceList { get; }
        DateTime? Start { get; }
        DateTime? End { get; }
    }
}
