/*
 * Tells the workorder service's ExportAs which work orders to read, under which external system
 * key, and how to fill the exported fields by default.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.DynamicMapping;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order.PickUpFurniture
{
    public class TelvaVioPickupFurnitureExportAsModel : IExportAsModel
    {
        public IWorkorderQueryModel Query { get; }

        public string ExternalSystem => "telvavioPickUpFurniture";
        
        /// <summary>
        /// The getter builds a new array on each read. The fields are crossed: ExternalReference
        /// receives the internal Id and WorkorderId the order's ExternalReference. TelvaVioWebApi
        /// puts WorkorderId into the edit path and ExternalReference into error messages.
        /// </summary>
        public IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings => new[]
        {
            new DynamicExportDefaultMapping<IWorkorderModelResult>("ExternalReference", order => order.Id),
            new DynamicExportDefaultMapping<IWorkorderModelResult>("WorkorderId", order => order.ExternalReference),
            new DynamicExportDefaultMapping<IWorkorderModelResult>("Status", order => order.Status),
            new DynamicExportDefaultMapping<IWorkorderModelResult>("Company", order => order.Company),
            new DynamicExportDefaultMapping<IWorkorderModelResult>("ExternalSystem", order => order.ExternalSystem),
            new DynamicExportDefaultMapping<IWorkorderModelResult>("Modified", order => order.Modified)
        };
        
        public TelvaVioPickupFurnitureExportAsModel(IWorkorderQueryModel query)
        {
            Query = query;
        }
    }
}
