/*
 * Builds the filter set that picks which work orders are exported: those of the configured
 * company, modified at or after the config's FetchFrom, and tagged with the configured external
 * system.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.ExternalSync.IAuditor.Constants;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    public class AuditorWorkOrderQueryModel : IWorkorderQueryModel
    {
        private IEnumerable<IDynamicQuery> _dynamicQueries;
        private readonly IExportOrderConfig _config;

        /// <summary>
        /// Built on first read and then cached, so later changes to the config are not seen by this
        /// instance.
        /// </summary>
        public IEnumerable<IDynamicQuery> DynamicQueries => _dynamicQueries ?? (_dynamicQueries = ParseDynamicQueries());

        public AuditorWorkOrderQueryModel(IExportOrderConfig config)
        {
            _config = config;
        }

        private IEnumerable<IDynamicQuery> ParseDynamicQueries()
        {
            return new List<IDynamicQuery>
            {
                new DynamicQuery("workorder_company", _config.Company, DynamicQueryOperator.EqualTo),
                new DynamicQuery("workorder_modified", _config.FetchFrom, DynamicQueryOperator.GreaterOrEqualTo),
                new DynamicQuery("workorder_externalsystem", _config.ExternalSystem, DynamicQueryOperator.EqualTo),
            };
        }
    }
}
