using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.Core.Types.__SupplierInvoice;
using System;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.ImportedSupplierInvoice
{
    /// <summary>
    /// Defines the properties and methods of the IImportedSupplierInvoiceRepository.
    /// </summary>
    public interface IImportedSupplierInvoiceRepository
    {

        /// <summary>
        /// Delete the ImportedSupplier based on the company Id
        /// </summary>
        /// <param name="companyId"></param>
        void DeleteAll(int companyId);

        /// <summary>
        /// Imports a set of supplier invoices
        /// </summary>
        void Import(IEnumerable<IImportedSupplierInvoiceAdapter> supplierInvoices);

        /// <summary>
        /// Imports an ImportedSupplier
        /// </summary>
        /// <param name="dto"></param>
        void Import(IImportedSupplierInvoiceDto dto);

        /// <summary>
        /// Removes all rows with the given guid, except the ones with the given combination of rows, as per the Keys
        /// </summary>
        /// <param name="companyId"></param>
        /// <param name="guid"></param>
        /// <param name="keepRows"></param>
        void DeleteOtherRows(int? companyId, Guid guid, IEnumerable<(int? Project0, int? Project1, int? Project2, int? DocumentNo)> keepRows);
        /// <summary>
        /// Returns the local currency settings for supplier invoices. It takes no company id,
        /// unlike DeleteAll and DeleteOtherRows.
        /// </summary>
        SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings();


    }
}
