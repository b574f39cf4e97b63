/*
 * Supplies the filters for both TelvaVio exports: workorders of the configured company that were
 * modified after FetchFrom and belong to the given external system name.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
    internal class TelvaVioWorkorderQueryModel : IWorkorderQueryModel
    {
        private IEnumerable<IDynamicQuery> _dynamicQueries;

        private readonly IExportOrderConfig _config;
        private readonly string _externalSystem;

        /// <summary>
        /// The filter list is built on first access and then cached, and the config values are read
        /// only at that moment, so later changes to the config are not seen.
        /// </summary>
        public IEnumerable<IDynamicQuery> DynamicQueries => _dynamicQueries ??= ParseDynamicQueries();

        public TelvaVioWorkorderQueryModel(IExportOrderConfig config, string externalSystem)
        {
            _config = config;
            _externalSystem = externalSystem;
        }

        private IEnumerable<IDynamicQuery> ParseDynamicQueries()
        {
            return new List<IDynamicQuery>
            {
                new DynamicQuery("workorder_company", _config.Company, DynamicQueryOperator.Equal),
                new DynamicQuery("workorder_modified", _config.FetchFrom, DynamicQueryOperator.GreaterThan),
                new DynamicQuery("workorder_externalsystem", _externalSystem, DynamicQueryOperator.Equal)
            };
        }
    }
}
