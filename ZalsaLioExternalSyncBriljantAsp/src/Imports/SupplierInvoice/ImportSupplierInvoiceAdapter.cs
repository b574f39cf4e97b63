/*
 * Presents a fetched supplier invoice through the import interface and adds the company id. Each
 * property reads through to the wrapped model when it is accessed, so changes made to that model
 * after construction show up here; only CompanyId is fixed in the constructor. Regunr is not
 * exposed.
 */
using System;
using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.ExternalSync.BriljantAsp.Models;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.SupplierInvoice
{
    public class ImportSupplierInvoiceAdapter : IImportedSupplierInvoiceAdapter
    {
        private readonly BriljantAspSupplierInvoice _supplierInvoice;

        public string Project => _supplierInvoice.Project;
        public int DocumentNo => _supplierInvoice.DocumentNo;
        public DateTime InvoiceDate => _supplierInvoice.InvoiceDate;
        public string SupplierInvoiceNo => _supplierInvoice.SupplierInvoiceNo;
        public string SupplierName => _supplierInvoice.SupplierName;
        public decimal Sum => _supplierInvoice.Sum;
        public decimal InvoiceTotal => _supplierInvoice.InvoiceTotal;
        public string InvoiceType => _supplierInvoice.InvoiceType;
        public int CompanyId { get; }

        public ImportSupplierInvoiceAdapter(BriljantAspSupplierInvoice supplierInvoice, int companyId)
        {
            _supplierInvoice = supplierInvoice;
            CompanyId = companyId;
        }
    }
}
