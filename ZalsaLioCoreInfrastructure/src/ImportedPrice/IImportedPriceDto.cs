/*
 * One article price in a named price list for a company, optionally limited by start and end
 * dates.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedPrice
{
    public interface IImportedPriceDto
    {
        string No { get; }
        int? Company { get; }
        string PriceList { get; }
        decimal? Price { get; }
        int? NoDelete { get; }
        Guid? Guid { get; }
        DateTime? Start { get; }
        DateTime? End { get; }
    }
}
