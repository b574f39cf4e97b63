/*
 * Packages one CatalystOne user with the default field mappings and the company id for the
 * salesman import service, tagged with the source system name.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class SalesmanDynamicMappingModel : ISalesmanDynamicMappingModel<User>
    {
        private readonly IImportCatalysOneEmployeeConfig _config;

        public SalesmanDynamicMappingModel(IImportCatalysOneEmployeeConfig config, User model, IEnumerable<IDymanicMappingDefaultValue<User>> defaultMappings)
        {
            _config = config;
            Model = model;
            DefaultMappings = defaultMappings;
        }

        public User Model { get; }

        public string ExternalSystem => "CatalystOne";

        public IEnumerable<IDymanicMappingDefaultValue<User>> DefaultMappings { get; }

        /// <summary>
        /// No external reference is supplied for this source.
        /// </summary>
        public string ExternalReference => null;
        /// <summary>
        /// Read from the config on each access rather than stored at construction.
        /// </summary>
        public int CompanyId => _config.CompanyId;
    }
}
