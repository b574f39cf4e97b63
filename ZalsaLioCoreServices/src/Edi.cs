/*
 * Declares EDI import. Import takes one order header with its lines and returns a success flag
 * with a nullable id. Every value-typed header and line field is nullable, and the header can name
 * its supplier both by text and by number.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.Edi;

public interface IEdiService
{
    IImportEdiModelResult Import(IImportEdiModel model);
}

public interface IImportEdiLineModel
{
    string ArticleNo { get; }
    string Name { get; }
    decimal? Quantity { get; }
    decimal? PriceBuy { get; }
    string Unit { get; }
    decimal? Discount { get; }
}

public interface IImportEdiModel
{
    IEnumerable<IImportEdiLineModel> Lines { get; }
    string OrderNumber { get; }
    int? Company { get; }
    string SupplierName { get; }
    int? Supplier { get; }
    DateTime? Date { get; }
    string Reference { get; }
    string OrderMarking { get; }
    int? Status { get; }
}

public interface IImportEdiModelResult
{
    bool Success { get; }
    int? Id { get; }
}
