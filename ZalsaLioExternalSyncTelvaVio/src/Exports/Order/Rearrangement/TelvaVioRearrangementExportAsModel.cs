/*
 * Tells the workorder export which query to run and how to map each result row for the
 * rearrangement sync. It tags the export with the "telvavioRearrangement" system, the same value
 * the sync passes to its query model.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.Rearrangement
{
    public class TelvaVioRearrangementExportAsModel : IExportAsModel
    {
        public IWorkorderQueryModel Query { get; }
        public string ExternalSystem { get => "telvavioRearrangement"; }

        /// <summary>
        /// The workorder's own Id goes under ExternalReference and its ExternalReference under
        /// WorkorderId. A new list is built on every read.
        /// </summary>
        public IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings =>
            new List<DynamicExportDefaultMapping<IWorkorderModelResult>>
            {
                new("ExternalReference", order => order.Id),
                new("WorkorderId", order => order.ExternalReference),
                new("Status", order => order.Status),
                new("Company", order => order.Company),
                new("ExternalSystem", order => order.ExternalSystem),
                new("Modified", order => order.Modified)
            };

        public TelvaVioRearrangementExportAsModel(IWorkorderQueryModel query)
        {
            Query = query;
        }
    }

}
