/*
 * Tells the workorder export which workorders to take through Query, under the Pythagoras system
 * name, and how to fill PythagorasExport's Id and WorkorderStatus.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.DynamicMapping;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    public class PythagorasExportAsModel : IExportAsModel
    {
        public IWorkorderQueryModel Query { get; }

        public string ExternalSystem
        {
            get { return Configuration.SYNC_SYSTEM_NAME; }
        }


        public IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings { get; }

        public PythagorasExportAsModel(IWorkorderQueryModel query)
        {
            Query = query;
            // Id comes from the workorder's external reference, the errand id that the import
            // stored as text; Convert.ToInt32 gives 0 for null and throws on non-numeric text.
            DefaultMappings = new[]
            {
                new DynamicExportDefaultMapping<IWorkorderModelResult>(
                    "Id",
                    x => Convert.ToInt32(x.ExternalReference)
                ),

                new DynamicExportDefaultMapping<IWorkorderModelResult>(
                    "WorkorderStatus",
                    x => x.Status
                ),
            };
        }
    }
}
