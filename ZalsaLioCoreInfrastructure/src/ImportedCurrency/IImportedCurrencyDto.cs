/*
 * One currency code to import for a company, with an optional guid.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedCurrency
{
    public interface IImportedCurrencyDto
    {
        int? Company { get; }
        string Code { get; }
        int? NoDelete { get; }
        Guid? GuidId { get; }
    }
}
