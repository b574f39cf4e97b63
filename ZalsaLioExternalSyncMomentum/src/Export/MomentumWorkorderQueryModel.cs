/*
 * Builds the filters for the export query. It selects workorders of the configured company that
 * are tagged with the Momentum external system and were modified after FetchFrom.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public class MomentumWorkorderQueryModel : IWorkorderQueryModel
    {
        public IEnumerable<IDynamicQuery> DynamicQueries { get; }

        public MomentumWorkorderQueryModel(ExportWorkorderConfig config)
        {
            DynamicQueries = new List<IDynamicQuery>()
            {
                new DynamicQuery("workorder_company", config.CompanyId),
                new DynamicQuery("workorder_modified", config.FetchFrom, DynamicQueryOperator.GreaterThan),
                new DynamicQuery("workorder_externalsystem", "Momentum"),
            };
        }
    }
}
