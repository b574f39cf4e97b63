/*
 * Imports supplier invoice transactions from the service into the imported supplier invoice store
 * and advances the sync key to the highest regunr seen. On a resync, all stored imports for the
 * company are deleted first and the config's SyncKey is null, so every row is fetched again.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ImportedSupplierInvoice;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.SupplierInvoice
{
    public class ImportBriljantAspSupplierInvoice : BaseExternalSync
    {
        private readonly IBriljantAspRepository _briljantAspRepository;
        private readonly IImportedSupplierInvoiceService _importedSupplierInvoiceService;
        private readonly ILogger _logger;
        private readonly ImportBriljantAspSupplierInvoiceConfig _config;

        public ImportBriljantAspSupplierInvoice(
            IBriljantAspRepository briljantAspRepository,
            IImportedSupplierInvoiceService importedSupplierInvoiceService,
            ILogger logger,
            ImportBriljantAspSupplierInvoiceConfig config)
        {
            _briljantAspRepository = briljantAspRepository;
            _importedSupplierInvoiceService = importedSupplierInvoiceService;
            _logger = logger;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
            {
                _importedSupplierInvoiceService.DeleteAll(_config.CompanyId ?? 0);
            }

            var supplierInvoices = _briljantAspRepository.GetSupplierInvoices(_config.SyncKey).ToList();

            // An empty fetch returns NoChanges without setting a sync key. After a resync, the
            // deletion has already happened by this point.
            if (!supplierInvoices.Any())
            {
                return NoChanges();
            }

            _importedSupplierInvoiceService.Import(supplierInvoices
                .Select<Models.BriljantAspSupplierInvoice, IImportedSupplierInvoiceAdapter>(x => new ImportSupplierInvoiceAdapter(x, _config.CompanyId ?? 0)));

            // For fetched regunr values 101, 105 and 103 the key becomes "105". If that value
            // comes back as SyncKey, the next query asks for regunr above 105.
            return CompletedWithChanges(result => result.SyncKey(supplierInvoices.Max(x => x.Regunr).ToString()));
        }
    }
}
