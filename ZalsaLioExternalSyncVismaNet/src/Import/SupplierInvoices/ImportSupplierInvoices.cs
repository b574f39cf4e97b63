/*
 * Imports supplier invoices with each invoice's lines collapsed into one row per project. Run can
 * first wipe the company's stored invoices, then fetches all invoices and calls ProcessInvoice on
 * each. ProcessInvoice parses the project segment of every line, groups the line models by their
 * Project string, and imports one model per group carrying the group's summed cost.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System.Linq;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoices;

public class ImportSupplierInvoices : BaseExternalSync
{
    private readonly ImportSupplierInvoicesConfig _config;
    private readonly IVismaNetApiClient _client;
    private readonly IImportedSupplierInvoiceService _service;
    private readonly IProjectSegmentsParser _projectSegmentsParser;

    public ImportSupplierInvoices(
        ImportSupplierInvoicesConfig config, 
        IVismaNetApiClient client, 
        IImportedSupplierInvoiceService service,
        IProjectSegmentsParser projectSegmentsParser)
    {
        _config = config;
        _client = client;
        _service = service;
        _projectSegmentsParser = projectSegmentsParser;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        var endpoint = new Endpoint(_config.Url, "v1/supplierInvoice") { LastModified = _config.FetchFrom };
        var result = _client.List<ApiClient.Import.SupplierInvoice>(endpoint);

        var atLeastOne = false;
        
        foreach (var invoice in result.Result)
        {
            // The |= keeps the flag true once any invoice is processed, while still calling
            // ProcessInvoice for every invoice.
            atLeastOne |= ProcessInvoice(invoice);
        }

        return Completed(atLeastOne);
    }

    public bool ProcessInvoice(ApiClient.Import.SupplierInvoice invoice)
    {
        List<ImportSupplierInvoiceLinesModel> rawInvoiceLinesModels=new List<ImportSupplierInvoiceLinesModel>();
        // Invoices on hold are skipped without importing any line and do not count towards
        // atLeastOne.
        if (invoice.Hold == true)
            return false;
        foreach(var invoiceLine in invoice.InvoiceLines)
        {
            // First throws InvalidOperationException when no segment of the line's sub-account has
            // the configured project segment id, and that exception propagates out of Run.
            var project= invoiceLine.SubAccount.Segments.First(x=>x.segmentId==_config.ProjectNumberSegmentId).segmentValue;
            IProjectSegments projectSegments=_projectSegmentsParser.Parse(project);
             
            rawInvoiceLinesModels.Add(new ImportSupplierInvoiceLinesModel(_config, invoice, invoiceLine,projectSegments));
        }
        
        List<ImportSupplierInvoiceLinesModel> invoiceLinesModels=new List<ImportSupplierInvoiceLinesModel>();
        // Example: lines costing 100 and 50 for project "12" and 30 for project "3" give two
        // imports with ActualSum 150 and 30; each group's header fields come from its first line.
        foreach(var group in rawInvoiceLinesModels.GroupBy(l=>l.Project))
        {
            var invoiceLineModel = group.First();
            invoiceLineModel.ActualSum=group.Sum(l=>l.InvoiceLineCost);
            invoiceLinesModels.Add(invoiceLineModel);
        }

        foreach (var invoiceLinesModel in invoiceLinesModels)
        {
            _service.Import(invoiceLinesModel);
        }
        // Returns true for any invoice not on hold, even one with no lines and therefore nothing
        // imported.
        return true;
    }
}
