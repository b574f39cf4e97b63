/*
 * Describes which projects are exported to Briterix and how their fields fill a new order.
 * ProjectExportModel pairs a query model with default mappings from project fields to order keys.
 * ProjectQueryModel builds its filter list from the export config: the company, a lower bound on
 * the creation date, then any configured queries.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.ExternalSync.Briterix.Constants;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project {
    public class ProjectExportModel : IProjectExportModel {
        public IProjectQueryModel Query { get; }
        public string ExternalSystem => Configuration.SYNC_SYSTEM_NAME;
        public IEnumerable<IDynamicExportDefaultMapping<IProjectModelResult>> DefaultMappings {
            // Builds a new array on every read. Keys match INewBriterixOrderDto property names,
            // spelling included; Adress and Project both come from Workingsite.
            get => new[] {
                new DynamicExportDefaultMapping<IProjectModelResult>("DateTime", project => project.Created),
                new DynamicExportDefaultMapping<IProjectModelResult>("Adress", project => project.Workingsite),
                new DynamicExportDefaultMapping<IProjectModelResult>("Project", project => project.Workingsite),
                new DynamicExportDefaultMapping<IProjectModelResult>("Littera", project => project.ProjectNumber),
                new DynamicExportDefaultMapping<IProjectModelResult>("CustomerId", project => project.No),
            };
        }

        public ProjectExportModel(IProjectQueryModel query) {
            Query = query;
        }
    }
    public class ProjectQueryModel : IProjectQueryModel {
        private readonly IExportProjectConfig _config;
        private IEnumerable<IDynamicQuery> _dynamicQueries;
        /// <summary>
        /// The list is built on first read and cached, so later changes to the config's queries are
        /// not picked up.
        /// </summary>
        public IEnumerable<IDynamicQuery> DynamicQueries => _dynamicQueries ?? (_dynamicQueries = ParseDynamicQueries());
        public ProjectQueryModel(IExportProjectConfig config) {
            _config = config;
        }
        private IEnumerable<IDynamicQuery> ParseDynamicQueries() {
            // Built-in filters come first: projects of the configured company created at or after
            // FetchFrom. Both values come through IExternalSyncConfig, since IExportProjectConfig
            // does not declare them itself.
            var dynamicQueries = new List<IDynamicQuery> {
                new DynamicQuery("project_company", _config.CompanyId),
                new DynamicQuery("project_created", _config.FetchFrom, DynamicQueryOperator.GreaterThanOrEqual)
            };
            
            // AddRange throws ArgumentNullException if the config's Queries is null.
            dynamicQueries.AddRange(_config.Queries);

            return dynamicQueries;
        }
    }
}
