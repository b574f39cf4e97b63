/*
 * Picks and builds the customer invoice import for a sync config. AppliesTo matches configs whose
 * ResourceType is the KundfakturorVismaNetImport value. Create wraps the config and builds a
 * Visma.net API client from it. It passes both, with the services injected once into this factory,
 * to a new ImportCustomerInvoices.
 */
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoiceFile;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    public class ImportCustomerInvoicesFactory : IExternalSyncFactory
    {
        private readonly IImportedInvoiceService _service;
        private readonly IProjectSegmentsParser _projectSegmentsParser;
        private readonly IImportedInvoiceFileService _fileService;


        public ImportCustomerInvoicesFactory(IImportedInvoiceService service, IImportedInvoiceFileService fileService, IProjectSegmentsParser projectSegmentsParser)
        {
            _service = service;
            _fileService = fileService;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int) ExternalSyncType.KundfakturorVismaNetImport;
        }
        
        /// <summary>
        /// Each call gets its own config and client, while the three services are shared by every
        /// import this factory creates.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomerInvoicesConfig(syncConfig);
            var client = new VismaNetApiClient(config);
            
            return new ImportCustomerInvoices(config, client, _service, _fileService, _projectSegmentsParser);
        }
    }
}
