/*
 * Presents one supplier invoice, limited to the rows of one project-segment group, as the record
 * the import service writes. The amount comes from that group's rows and is passed with the
 * invoice's local rate to the conversion helper, while totals, dates and names come from the whole
 * invoice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.__SupplierInvoice;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices
{
	public class ImportSupplierInvoicesModel : IImportedSupplierInvoiceModel
	{
		private readonly VismaEEkonomiApi.Models.Import.SupplierInvoice _supplierInvoice;
		private readonly ImportSupplierInvoiceConfig _config;
		private readonly IReadOnlyCollection<SupplierInvoiceRow> _invoiceRows;
		private readonly Project _project;
		private readonly IProjectSegments? _projectSegments;
		private readonly decimal? _localRate;

		public int? Project0 => _projectSegments?.Project0;
		public int? Project1 => _projectSegments?.Project1;
		public int? Project2 => _projectSegments?.Project2;
		public int? DocumentNo => HelperMethods.GetCorrectDocumentNo(_supplierInvoice.InvoiceDate.ToNullableDateTime(), _supplierInvoice.VoucherNumber);
		public int? CompanyId => _config.CompanyId;
		public DateTime? InvoiceDate => _supplierInvoice.InvoiceDate.ToNullableDateTime();
		public string SupplierName => _supplierInvoice.SupplierName;
		/// <summary>
		/// Credit type "K" only when IsCreditInvoice is true; false or null give "F".
		/// </summary>
		public string SupplierInvoiceType => _supplierInvoice.IsCreditInvoice.HasValue && _supplierInvoice.IsCreditInvoice.Value ? "K" : "F";
		public decimal? Sum => ImportedSupplierInvoiceLocalCurrency.ToLocalOrSame(InvoiceCurrencySum(), _localRate);
		public string SupplierInvoiceNo => _supplierInvoice.InvoiceNumber;
		public int? NoDelete => null;
		public string? Paid => null;
		/// <summary>
		/// Both totals are the whole invoice's TotalAmount, not the group's, so every group record
		/// of one invoice repeats them.
		/// </summary>
		public decimal? Total => _supplierInvoice.TotalAmount;
		public decimal? InvoiceTotal => _supplierInvoice.TotalAmount;
		public string Project => _project.Number;
		/// <summary>
		/// The Guid constructor throws a FormatException when Id is not a GUID string.
		/// </summary>
		public Guid? Guid => new Guid(_supplierInvoice.Id);

		public ImportSupplierInvoicesModel(VismaEEkonomiApi.Models.Import.SupplierInvoice supplierInvoice, ImportSupplierInvoiceConfig config, IEnumerable<SupplierInvoiceRow> invoiceRows, Project project, IProjectSegments? projectSegments, decimal? localRate)
		{
			_supplierInvoice = supplierInvoice;
			_config = config;
			// Copied into a list once, so every Sum read sees the same rows.
			_invoiceRows = invoiceRows.ToList();
			_project = project;
			_projectSegments = projectSegments;
			_localRate = localRate;
		}

		private decimal? InvoiceCurrencySum()
		{
			// Rows whose GetSum result is null are skipped, and if none remain the sum is null
			// rather than 0; for example, amounts 100 and null give 100.
			var amounts = _invoiceRows.Select(x => HelperMethods.GetSum(x.CreditAmount, x.DebetAmount)).Where(x => x != null).ToList();
			return amounts.Count == 0 ? null : amounts.Sum();
		}
	}
}
