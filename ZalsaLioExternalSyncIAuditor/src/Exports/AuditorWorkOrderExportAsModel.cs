using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.DynamicMapping;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.IAuditor.Exports
{
    /// <summary>
    /// Defines which work orders are exported for this service (Query) and which fields each row
    /// gets.
    /// </summary>
    public class AuditorWorkOrderExportAsModel : IExportAsModel
    {
        public IWorkorderQueryModel Query { get; }

        public string ExternalSystem => "iauditor";

        /// <summary>
        /// The names match the properties of MelroroWorkOrderDto. ExternalReference receives the
        /// local Id, while ActionId receives the work order's ExternalReference, which is the
        /// external action id. A new array is built on each access.
        /// </summary>
        public IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings =>
            new DynamicExportDefaultMapping<IWorkorderModelResult>[]
            {
                new DynamicExportDefaultMapping<IWorkorderModelResult>("ExternalReference", order => order.Id),
                new DynamicExportDefaultMapping<IWorkorderModelResult>("ActionId", order => order.ExternalReference),
                new DynamicExportDefaultMapping<IWorkorderModelResult>("Status", order => (order.Status)),
                new DynamicExportDefaultMapping<IWorkorderModelResult>("Modified", order => order.Modified),
                new DynamicExportDefaultMapping<IWorkorderModelResult>("Company", order => order.Company),
                new DynamicExportDefaultMapping<IWorkorderModelResult>("ExternalSystem", order => order.ExternalSystem),
            };

        public AuditorWorkOrderExportAsModel(IWorkorderQueryModel queryModel)
        {
            Query = queryModel;
        }
    }
}
