/*
 * Describes the single pre-invoice line created for each imported receipt. MaterialId becomes the
 * manual article number and NetQuantity the manual quantity.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts
{
    public class PreInvoiceLineDynamicMappingModel : IPreInvoiceLineDynamicMappingModel<LoadingReceipt>
    {
        public LoadingReceipt Model { get; }
        public string ExternalSystem => "Briterix";
        /// <summary>
        /// A new array is built on every read.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<LoadingReceipt>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<LoadingReceipt>("preinvoice_line_manual_articleno", x => x.MaterialId),
            new DymanicMappingDefaultValue<LoadingReceipt>("preinvoice_line_manual_quantity", x => x.NetQuantity),
        };

        public PreInvoiceLineDynamicMappingModel(LoadingReceipt model)
        {
            Model = model;
        }
    }
}
