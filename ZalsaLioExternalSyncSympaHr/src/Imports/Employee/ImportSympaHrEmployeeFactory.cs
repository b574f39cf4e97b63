/*
 * Acts as an IExternalSyncFactory that claims sync configs of type ImportSympaHrSalesman and
 * builds the employee import for them. Create wraps the raw config in ImportSympaHrEmployeeConfig
 * and opens a SympaHR API client with the URL and credentials read from it. It then returns an
 * ImportSympaHrEmployee that shares that same config object.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.SympaHr.Interfaces;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
    public class ImportSympaHrEmployeeFactory : IExternalSyncFactory
    {
        private readonly ISalesmanService _salesmanService;
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly ISympaHrApiFactory _sympaHrApiFactory;

        public ImportSympaHrEmployeeFactory(ISalesmanService salesmanService, ISalesmanImportService salesmanImportService,
            ISympaHrApiFactory sympaHrApiFactory)
        {
            _salesmanService = salesmanService;
            _salesmanImportService = salesmanImportService;
            _sympaHrApiFactory = sympaHrApiFactory;
        }

        /// <summary>
        /// Create doesn't repeat this type check, so it relies on callers asking AppliesTo first.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportSympaHrSalesman;
        }

        public IExternalSync Create(ExternalSyncConfig externalSyncConfig)
        {
            var config = new ImportSympaHrEmployeeConfig(externalSyncConfig);

            // Each Create call makes a new API client from the credentials stored at that moment.
            return new ImportSympaHrEmployee(_sympaHrApiFactory.Create(config.BaseUrl, config.Username, config.Password), _salesmanService, config);
        }
    }
}
