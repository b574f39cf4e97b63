/*
 * Read-only view of one imported supplier invoice: document and invoice numbers, date, supplier,
 * project, decimal amounts, invoice type and company id.
 */
using System;


namespace ZalsaLio.Core.Types.__ImportedSupplierInvoice;

public interface IImportedSupplierInvoiceAdapter
{
	string   Project           { get; }
	int      DocumentNo        { get; }
	DateTime InvoiceDate       { get; }
	string   SupplierInvoiceNo { get; }
	string   SupplierName      { get; }
	decimal  Sum               { get; }
	decimal  InvoiceTotal      { get; }
	string   InvoiceType       { get; }
	int      CompanyId         { get; }
}
