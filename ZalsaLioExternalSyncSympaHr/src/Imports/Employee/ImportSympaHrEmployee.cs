/*
 * Pulls employees from the SympaHR API and imports the new ones as salesmen through
 * ISalesmanService, wrapping each in a SalesmanAdapter. A record counts as new when its numeric
 * SympaID is above the last synced key and its employee number is not on the exclusion list. The
 * highest imported SympaID becomes the next sync key.
 */
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.SympaHr.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
    public class ImportSympaHrEmployee : BaseExternalSync
    {
        private readonly ISympaHrApi _sympaHrApi;
        private readonly ISalesmanService _salesmanService;
        private readonly ImportSympaHrEmployeeConfig _config;

        public ImportSympaHrEmployee(ISympaHrApi sympaHrApi, ISalesmanService salesmanService, ImportSympaHrEmployeeConfig config)
        {
            _sympaHrApi = sympaHrApi;
            _salesmanService = salesmanService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // A non-numeric SympaID drops the record. A missing last key counts as 0, so every
            // positive ID passes. The employee number is rounded to a whole long before the
            // exclusion check.
            var employees = _sympaHrApi.GetEmployees()
                .Where(x => long.TryParse(x.SympaID, out var sympaId) && sympaId > _config.LastSympaIdSynced.GetValueOrDefault() && !_config.ExcludeEmployeeNumbers.Contains(Convert.ToInt64(x.EmployeeNumber.GetValueOrDefault())))
                .ToList();

            if (!employees.Any())
            {
                return NoChanges();
            }

            // The company falls back to 0 when the config has none.
            _salesmanService.Import(employees.Select(x => new SalesmanAdapter(x, _config.CompanyId ?? 0)), default(SalesmanSpecification));

            return CompletedWithChanges(result => { result.SyncKey(employees.Max(x => long.Parse(x.SympaID)).ToString()); });
        }
    }
}
