using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedSupplierInvoice
{
    /// <summary>
    /// Defines the properties and methods of the IImportedSupplierInvoiceDto.
    /// </summary>
    public interface IImportedSupplierInvoiceDto
    {
        /// <summary>
        /// Imported Supplier Invoice Project0
        /// </summary>
        int? Project0 { get; }

        /// <summary>
        /// Imported Supplier Invoice Project1
        /// </summary>
        int? Project1 { get; }

        /// <summary>
        /// Imported Supplier Project2
        /// </summary>
        int? Project2 { get; }

        /// <summary>
        /// Imported Supplier Invoice Document No
        /// </summary>
        int? DocumentNo { get; }

        /// <summary>
        /// Imported Supplier Invoice CompanyId
        /// </summary>
        int? CompanyId { get; }

        /// <summary>
        /// Imported Supplier Invoice Date
        /// </summary>
        DateTime? InvoiceDate { get; }

        /// <summary>
        /// Imported Supplier Invoice SupplierName
        /// </summary>
        string SupplierName { get; }

        /// <summary>
        /// Imported Supplier Invoice SupplierInvoiceType
        /// </summary>
        string SupplierInvoiceType { get; }

        /// <summary>
        /// Imported Supplier Invoice Sum
        /// </summary>
        decimal? Sum { get; }

        /// <summary>
        /// Imported Supplier SupplierInvoiceNo
        /// </summary>
        string SupplierInvoiceNo { get; }

        /// <summary>
        /// Imported Supplier Invoice NoDelete
        /// </summary>
        int? NoDelete { get; }

        /// <summary>
        /// Imported Supplier Invoice Paid
        /// </summary>
        string Paid { get; }

        /// <summary>
        /// Imported Supplier Invoice Total
        /// </summary>
        decimal? Total { get; }

        /// <summary>
        /// Imported Supplier Invoice InvoiceTotal
        /// </summary>
        decimal? InvoiceTotal { get; }

        /// <summary>
        /// Imported Supplier Invoice Project
        /// </summary>
        string Project { get; }

        /// <summary>
        /// Imported Supplier Invoice Guid
        /// </summary>
        Guid? Guid { get; }
    }
}
