/*
 * Declares the EDI order import. One order header goes in with its article lines and with nullable
 * company, supplier, date, status, work order and project fields. An optional id and a success
 * flag come out.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Edi
{
    public interface IEdiRepository
    {
        IImportEdiDtoResult Import(IImportEdiDto model);
    }
    
    public interface IImportEdiDto
    {
        IEnumerable<IImportEdiLineDto> Lines { get; }
        string OrderNumber { get; }
        int? Company { get; }
        string SupplierName { get; }
        /// <summary>
        /// The supplier is given both as a nullable id and as SupplierName.
        /// </summary>
        int? Supplier { get; }
        DateTime? Date { get; }
        string Reference { get; }
        string OrderMarking { get; }
        int? Status { get; }
        int? Workorder { get; }
        int? Project0 { get; }
        int? Project1 { get; }
        int? Project2 { get; }
    }
    
    public interface IImportEdiLineDto
    {
        string ArticleNo { get; }
        string Name { get; }
        decimal? Quantity { get; }
        decimal? PriceBuy { get; }
        string Unit { get; }
        decimal? Discount { get; }
    }
    
    public interface IImportEdiDtoResult
    {
        int? Id { get; }
        bool Success { get; }
    }
}
