/*
 * Imports customer invoices for one company. After an optional wipe, each invoice fetched since
 * the last sync yields one imported record per row that carries a project. The number of each
 * row's project is first parsed into segments. The PDF of each numbered invoice is downloaded and
 * stored once. PDF failures are logged per invoice and do not stop the run, but failures while
 * fetching projects or importing rows are not caught here.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Invoices;

public class ImportInvoices : BaseExternalSync
{
    private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
    private readonly IImportedInvoiceService _importedInvoiceService;
    private readonly IProjectSegmentsParser _projectSegmentsParser;
    private readonly ImportInvoicesConfig _config;
    private readonly ILogger<ImportInvoices> _logger;

    public ImportInvoices(IVismaEEkonomiRepository vismaEEkonomiRepository,
        IImportedInvoiceService importedInvoiceService,
        IProjectSegmentsParser projectSegmentsParser, ImportInvoicesConfig config, ILogger<ImportInvoices> logger)
    {
        _vismaEEkonomiRepository = vismaEEkonomiRepository;
        _importedInvoiceService = importedInvoiceService;
        _projectSegmentsParser = projectSegmentsParser;
        _config = config;
        _logger = logger;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            // On resync all stored invoices of the company are removed before importing, and
            // FetchFrom is null.
            _importedInvoiceService.DeleteAll(_config.CompanyId);
        }

        var invoices = _vismaEEkonomiRepository.GetInvoices(_config.FetchFrom);
        var changed = false;
        // ToList materializes the whole result before any per-row repository calls are made.
        foreach (var invoice in invoices.ToList())
        {
            // Rows without a project id are not imported. An invoice with no such rows still has
            // its PDF handled below.
            foreach (var row in invoice.Rows.Where(x => !string.IsNullOrEmpty(x.ProjectId)))
            {
                // Each project row triggers its own repository lookup, even when several rows
                // share a project.
                var project = _vismaEEkonomiRepository.GetProjectsWithId(row.ProjectId);
                var segments = _projectSegmentsParser.Parse(project.Number);
                _importedInvoiceService.Import(new ImportInvoicesModel(invoice, row, segments, project, _config));
                changed = true;
            }

            // A PDF is stored under the invoice number, so an invoice without one is skipped, and
            // a file that is already stored is not downloaded again.
            if (invoice.InvoiceNumber == null) continue;
            if (_importedInvoiceService.FileExists(_config.CompanyId, invoice.InvoiceNumber.Value)) continue;

            try
            {
                // The repository returns PDF metadata, and its Url is then downloaded as raw
                // bytes.
                var pdf = _vismaEEkonomiRepository.GetInvoicePdf(invoice.Id);
                byte[] pdfBytes;
                using (var webClient = new System.Net.WebClient())
                {
                    pdfBytes = webClient.DownloadData(pdf.Url);
                }

                _importedInvoiceService.SaveFile(_config.CompanyId, invoice.InvoiceNumber.Value, pdfBytes);
            }
            catch (Exception exception)
            {
                // The error is logged with the invoice id and the loop moves on to the next
                // invoice. changed does not reflect PDF saves.
                _logger.LogError(exception,
                    $"Error downloading invoice PDF file. Invoice ID: {invoice.Id}");
            }
        }

        return Completed(changed);
    }
}
