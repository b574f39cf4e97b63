/*
 * Builds the workorder filter used by the status export.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    public class PythagorasQueryModel : IWorkorderQueryModel
    {
        public IEnumerable<IDynamicQuery> DynamicQueries { get; }

        public PythagorasQueryModel(ExportWorkorderConfig config)
        {
            // Filters for the config's company, a modified time after FetchFrom, and the same
            // system name that the import mapping reports, so only Pythagoras workorders changed
            // after FetchFrom are exported.
            DynamicQueries = new List<IDynamicQuery>
            {
                new DynamicQuery("workorder_company", config.CompanyId, DynamicQueryOperator.IsEqual),
                new DynamicQuery("workorder_modified", config.FetchFrom, DynamicQueryOperator.IsGreaterThan),
                new DynamicQuery("workorder_externalsystem", Configuration.SYNC_SYSTEM_NAME, DynamicQueryOperator.IsEqual)
            };
        }
    }
}
