/*
 * Imports purchase invoices from the remote API into the supplier-invoice store. Run clears the
 * company's invoices on resync and lists the purchase invoices modified after FetchFrom in UTC.
 * For each one it parses the project string into segments and imports a model built from the
 * invoice and those segments. The result tells whether any invoice was imported.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using ZalsaLio.Core.SharedKernel.Odata.Filters;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoices
{
    public class ImportSupplierInvoices : BaseExternalSync
    {
        private readonly ImportSupplierInvoicesConfig _config;
        private readonly IBusinessCentralApiClient _client;
        private readonly IImportedSupplierInvoiceService _service;
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ImportSupplierInvoices(ImportSupplierInvoicesConfig config, IBusinessCentralApiClient client, IImportedSupplierInvoiceService service, IProjectSegmentsParser projectSegmentsParser)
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

            // The window starts exactly at FetchFrom, with no day of overlap as in the
            // customer-invoice import.
            var endpoint = new Endpoint(_config.Url, "purchaseInvoices")
            {
                OdataFilter = new ODataFilter<PurchaseInvoice>(
                        DateGreaterThan<PurchaseInvoice>.
                            Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime()))
                    .Build()
            };

            var invoices = _client.List<PurchaseInvoice>(endpoint);

            var hasImported = false;
            foreach (var supInv in invoices.Result)
            {
                // Each invoice yields exactly one import, whatever its project string parses into.
                var projectSegments = _projectSegmentsParser.Parse(supInv.Project);

                _service.Import(new ImportSupplierInvoicesModel(_config, supInv, projectSegments));
                hasImported = true;
            }

            return Completed(hasImported);
        }
    }
}
