using System;

namespace ZalsaLio.Core.Infrastructure.ImportedSupplierInvoicePayment
{
    /// <summary>
    /// Defines the properties and methods of the IImportedSupplierInvoicePaymentDto.
    /// </summary>
    public interface IImportedSupplierInvoicePaymentDto
    {
        /// <summary>
        /// Imported Supplier Invoice Payment Company
        /// </summary>
        int? Company { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment Document No
        /// </summary>
        int? DocumentNo { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment Sum
        /// </summary>
        decimal? Sum { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment PaymentDate
        /// </summary>
        DateTime? PaymentDate { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment NoDelete
        /// </summary>
        int? NoDelete { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment RowNum
        /// </summary>
        int? RowNum { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment SubType
        /// </summary>
        string SubType { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment Reference
        /// </summary>
        int? Reference { get; }

        /// <summary>
        /// Imported Supplier Invoice Payment Guid
        /// </summary>
        Guid? Guid { get; }
    }
}
