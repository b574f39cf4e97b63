/*
 * Imports SympaHR employees through ISalesmanImportService's dynamic mapping rather than through
 * the adapter-based salesman service. It filters the fetched employees the same way as
 * ImportSympaHrEmployee. It builds one set of default mappings from employee properties to
 * salesman columns and imports each employee with them. The sync key then moves to the highest
 * imported SympaID.
 */
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.SympaHr.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
	public class ImportSympaHrEmployeeNew : BaseExternalSync
    {
		private readonly ISympaHrApi _sympaHrApi;
		private readonly ISalesmanImportService _salesmanImportService;
		private readonly ImportSympaHrEmployeeConfig _config;

		public ImportSympaHrEmployeeNew(ISympaHrApi sympaHrApi, ISalesmanImportService salesmanImportService, ImportSympaHrEmployeeConfig config)
		{
			_sympaHrApi = sympaHrApi;
			_salesmanImportService = salesmanImportService;
			_config = config;
		}

		public override IExternalSyncResult Run()
		{
			var employees = _sympaHrApi.GetEmployees()
				.Where(x => long.TryParse(x.SympaID, out var sympaId) && sympaId > _config.LastSympaIdSynced.GetValueOrDefault() && !_config.ExcludeEmployeeNumbers.Contains(Convert.ToInt64(x.EmployeeNumber.GetValueOrDefault())))
				.ToList();

			if (!employees.Any())
			{
				return NoChanges();
			}

			// Each entry pairs a salesman column with a selector over the employee. The company
			// selector ignores the employee and returns the configured CompanyId, which may be
			// null.
			var defaultMappings = new[]
			{
				new DymanicMappingDefaultValue<Models.Employee>("salesman_company", x => _config.CompanyId),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_name", x => x.FullName),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_employeenumber", x => x.EmployeeNumber),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_phone", x => x.PhoneNumber),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_email", x => x.EmailAddress),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_username", x => x.Username),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_mobile", x => x.MobileNumber),
				new DymanicMappingDefaultValue<Models.Employee>("salesman_supervisor", x => x.ManagerFullName),
			};

			// Employees are imported one call at a time. If a call throws, Run stops before the
			// key is built, so this run produces no new sync key.
			foreach (var employee in employees)
			{
				_salesmanImportService.Import(new SalesmanDynamicMappingModel(_config, employee, defaultMappings));
			}

			// For example, if the imported SympaIDs are "7", "12" and "9", the key saved is "12",
			// and the next run skips IDs up to 12.
			return CompletedWithChanges(result => { result.SyncKey(employees.Max(x => long.Parse(x.SympaID)).ToString()); });
		}
	}
}
