/*
 * Describes one export request to the workorder service. Query limits which workorders are read,
 * ExternalSystem tags the request as Momentum, and DefaultMappings say which workorder result
 * field fills each ExportAterrapportering property. The service's output then feeds
 * ExportWorkorder, which turns each row into XML.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public class MomentumExportAsModel : IExportAsModel
    {
        public IWorkorderQueryModel Query { get; }
        public string ExternalSystem => "Momentum";
        public IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings { get; }

        public MomentumExportAsModel(ExportWorkorderConfig config)
        {
            // Mapping names come from nameof, so renaming an ExportAterrapportering property keeps
            // its mapping in step. Each lambda reads the matching field of a workorder result.
            DefaultMappings = new[]
            {
                new DynamicExportDefaultMapping<IWorkorderModelResult>(
                    nameof(ExportAterrapportering.ExternalReference),
                    order => order.ExternalReference
                ),	
                new DynamicExportDefaultMapping<IWorkorderModelResult>(
                    nameof(ExportAterrapportering.ChangedToCompleted),
                    order => order.ChangedToCompleted
                ),	
                new DynamicExportDefaultMapping<IWorkorderModelResult>(
                    nameof(ExportAterrapportering.WorkorderStatus),
                    order => order.Status
                ),		
            };

            // The query uses the same config, so the company and modified-since filters follow the
            // sync settings.
            Query = new MomentumWorkorderQueryModel(config);
        }

        /// <summary>
        /// Maps a status to its order status code. Completed and Hidden share "PÅG", Canceled gives
        /// "AVSL" and Signoff gives "MAK". Null or any other status gives an empty string.
        /// </summary>
        private string GetOrderstatusKod(WorkorderStatus? orderStatus)
        {
            if (orderStatus != null)
            {
                switch (orderStatus)
                {
                    case WorkorderStatus.Completed:
                    case WorkorderStatus.Hidden:
                        return "PÅG";
                    case WorkorderStatus.Canceled:
                        return "AVSL";
                    case WorkorderStatus.Signoff:
                        return "MAK";
                }
            }

            return "";
        }
    }
}
