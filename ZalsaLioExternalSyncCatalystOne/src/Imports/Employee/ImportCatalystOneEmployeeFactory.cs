/*
 * Plugs the CatalystOne employee import into the external sync framework. AppliesTo selects
 * configs by resource type. Create builds the typed config, an API repository from its URL and
 * credentials, and the sync job.
 */
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class ImportCatalystOneEmployeeFactory : IExternalSyncFactory
    {
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly ICatalystOneApiRepostoryFactory _catalystOneApiFactory;

        public ImportCatalystOneEmployeeFactory(ISalesmanImportService salesmanImportService, IAccessService accessService, ICatalystOneApiRepostoryFactory catalystOneApiFactory)
        {
            _salesmanImportService = salesmanImportService;
            _accessService = accessService;
            _catalystOneApiFactory = catalystOneApiFactory;
        }

        /// <summary>
        /// Only configs whose ResourceType equals the ImportCatalystOneEmployee enum value are
        /// handled by this factory.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportCatalystOneEmployee;

        public IExternalSync Create(ExternalSyncConfig externalSyncConfig)
        {
            // One config instance is shared by the repository factory model and the job, so both
            // read the same parameters.
            var config = new ImportCatalysOneEmployeeConfig(externalSyncConfig);

            return new ImportCatalystOneEmployee(_catalystOneApiFactory.Create(new CatalystOneApiFactoryModel(config)), _salesmanImportService, _accessService, config);
        }
    }
}
