/*
 * Bundles one employee with the shared default mappings and the config for ISalesmanImportService.
 * It tags the bundle with the external system name "SympaHR" and gives no specification or
 * external reference.
 */
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.SympaHr.Models;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
	public class SalesmanDynamicMappingModel : ISalesmanDynamicMappingModel<Models.Employee>
	{
		private readonly ImportSympaHrEmployeeConfig _config;

		public Models.Employee Model { get; }

		public string ExternalSystem => "SympaHR";

		public IEnumerable<IDymanicMappingDefaultValue<Models.Employee>> DefaultMappings { get; }

		public string Specification => null;

		public string ExternalReference => null;

		/// <summary>
		/// Falls back to 0 when no company is set. The salesman_company mapping still yields the
		/// raw value, which may be null.
		/// </summary>
		public int CompanyId => _config.CompanyId ?? 0;

		public SalesmanDynamicMappingModel(ImportSympaHrEmployeeConfig config, Models.Employee model, IEnumerable<IDymanicMappingDefaultValue<Models.Employee>> defaultMappings)
		{
			_config = config;

			Model = model;

			DefaultMappings = defaultMappings;
		}
	}
}
