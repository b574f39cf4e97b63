/*
 * Imports supplier invoices from the accounting API into the local supplier-invoice store, writing
 * one record for each group of an invoice's rows that share project segments. Run clears the
 * company's data when resyncing. It reads the local-currency settings once. Then, for each
 * invoice, it works out a rate, splits the rows into segment groups, builds an
 * ImportSupplierInvoicesModel for each group and hands it to the service. The keys of the records
 * written for an invoice are collected and passed to DeleteOtherRows, so import comes first and
 * deletion second.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.__SupplierInvoice;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices
{
	public class ImportSupplierInvoice : BaseExternalSync
	{
		private readonly IVismaEEkonomiRepository _repository;
		private readonly IImportedSupplierInvoiceService _service;
		private readonly IProjectSegmentsParser _parser;
		private readonly ImportSupplierInvoiceConfig _config;
		private readonly ILogger _logger;

		public ImportSupplierInvoice(IVismaEEkonomiRepository repository, IImportedSupplierInvoiceService service, 
			IProjectSegmentsParser parser, ImportSupplierInvoiceConfig config, ILogger<ImportSupplierInvoice> logger)
		{
			_repository = repository;
			_service = service;
			_parser = parser;
			_config = config;
			_logger = logger;
		}

		public override IExternalSyncResult Run()
		{
			// On resync every stored invoice of the company is deleted first, and
			// DeleteRemovedRows then does nothing, since no old rows remain.
			if (_config.Resync)
				_service.DeleteAll(_config.CompanyId);

			var localCurrency = GetLocalCurrencySettings();

			var supplierInvoices = _repository.GetSupplierInvoices(_config.FetchFrom);
			var importedSupplierInvoices = false;

			foreach (var supplierInvoice in supplierInvoices)
			{
				var rate = GetLocalRate(supplierInvoice, localCurrency);
				// Holds the document number and segment triple of each record written for this
				// invoice, so that the later delete keeps them.
				var createdInvoices = new List<(int? documentNo, int? project0, int? project1, int? project2)>();

				foreach (var (project, projectSegments, invoiceRows) in GetProjectGroups(supplierInvoice))
				{
					var supplierInvoicesModel = new ImportSupplierInvoicesModel(supplierInvoice, _config, invoiceRows, project, projectSegments, rate);

					_service.Import(supplierInvoicesModel);
					createdInvoices.Add((supplierInvoicesModel.DocumentNo, supplierInvoicesModel.Project0, supplierInvoicesModel.Project1, supplierInvoicesModel.Project2));
					importedSupplierInvoices = true;
				}

				// Also runs when no group was imported, for example when every row lacks a
				// ProjectId; the service then gets an empty key list.
				if (DeleteRemovedRows(supplierInvoice, createdInvoices))
					importedSupplierInvoices = true;
			}

			return Completed(importedSupplierInvoices);
		}

		private IEnumerable<(Project project, IProjectSegments projectSegments, List<SupplierInvoiceRow>)> GetProjectGroups(VismaEEkonomiApi.Models.Import.SupplierInvoice supplierInvoice)
		{
			return (supplierInvoice.Rows ?? Enumerable.Empty<SupplierInvoiceRow>())
				.Where(x => !string.IsNullOrEmpty(x.ProjectId))
				.GroupBy(x => x.ProjectId)
				.Select(projectRows =>
				{
					// One repository call per distinct ProjectId; the ToList below makes all of
					// these calls before the second grouping.
					var project = _repository.GetProjectsWithId(projectRows.Key);
					return (project, _parser.Parse(project.Number), projectRows.ToList());
				})
				.ToList()
				.GroupBy(x => (x.Item2?.Project0, x.Item2?.Project1, x.Item2?.Project2))
				.Select(group => (group.First().Item1, group.First().Item2, group.SelectMany(x => x.Item3).ToList()))
				.ToList();
		}

		private bool DeleteRemovedRows(VismaEEkonomiApi.Models.Import.SupplierInvoice supplierInvoice, IEnumerable<(int? documentNo, int? project0, int? project1, int? project2)> importedRows)
		{
			// Returns false, and deletes nothing, on resync, when the invoice has no rows, or when
			// its Id is not a GUID.
			if (_config.Resync || supplierInvoice.Rows == null || !supplierInvoice.Rows.Any())
				return false;

			if (!Guid.TryParse(supplierInvoice.Id, out var guid))
				return false;

			_service.DeleteOtherRows(_config.CompanyId, guid, importedRows);
			return true;
		}

		// A failing read keeps the invoice-currency import and is logged.
		private SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings()
		{
			try
			{
				// A null settings object counts as local-currency conversion being off.
				return _service.GetLocalCurrencySettings() ?? SupplierInvoiceLocalCurrencySettings.Off;
			}
			catch (Exception e)
			{
				_logger?.LogError(e, "Spiris supplier invoice import: cannot read the local-currency settings for company {CompanyId}. The import writes the invoice-currency amounts.", _config.CompanyId);
				return SupplierInvoiceLocalCurrencySettings.Off;
			}
		}

		private decimal? GetLocalRate(VismaEEkonomiApi.Models.Import.SupplierInvoice supplierInvoice, SupplierInvoiceLocalCurrencySettings localCurrency)
		{
			// Null when the settings do not convert this invoice's currency.
			if (!localCurrency.Converts(supplierInvoice.CurrencyCode))
				return null;

			var localRate = supplierInvoice.LocalCurrencyRate();
			// A missing rate is logged and returned as null, the same result as the no-conversion
			// case.
			if (localRate == null)
				_logger?.LogWarning("Spiris supplier invoice import: no rate for supplier invoice {InvoiceId} (CurrencyCode: {CurrencyCode}, CurrencyRate: {CurrencyRate}, RemainingAmount: {RemainingAmount}, RemainingAmountInvoiceCurrency: {RemainingAmountInvoiceCurrency}). The import writes the invoice-currency amounts.", supplierInvoice.Id, supplierInvoice.CurrencyCode, supplierInvoice.CurrencyRate, supplierInvoice.RemainingAmount, supplierInvoice.RemainingAmountInvoiceCurrency);

			return localRate;
		}
	}
}
