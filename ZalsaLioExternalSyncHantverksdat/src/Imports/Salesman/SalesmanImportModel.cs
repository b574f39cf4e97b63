/*
 * Wraps one Hantverksdata user as input for the salesman import service. It carries the user as
 * the mapping source, the default mappings built in ImportSalesmanSync.Run, and the external
 * system tag "hantverksdata". It also exposes the userDbId-based external reference and the
 * configured company.
 */
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Salesman
{
    public class SalesmanImportModel : ISalesmanDynamicMappingModel<User>, ISalesmanExternalReferenceLookup
    {

        private ImportSalesmanSyncConfig _config;
        public SalesmanImportModel(User user, ImportSalesmanSyncConfig config, IEnumerable<IDymanicMappingDefaultValue<User>> defaultMappings)
        {
            Model = user;
            _config = config;
            DefaultMappings = defaultMappings;
        }

        public User Model { get; }

        /// <summary>
        /// The workorder mapping model uses the same tag string.
        /// </summary>
        public string ExternalSystem => "hantverksdata";

        public IEnumerable<IDymanicMappingDefaultValue<User>> DefaultMappings { get; }

        /// <summary>
        /// Same userDbId value as the OAuth identity mapping; the import finds the salesman again by it.
        /// </summary>
        public string ExternalReference => Model.userDbId.ToString();
        /// <summary>
        /// Read from the config base class on each access.
        /// </summary>
        public int CompanyId => _config.CompanyId;

    }
}
