/*
 * Holds what the status export reads per workorder: the errand id, the status and the values keyed
 * by int value type id. IsCompleted decides whether a description and phase completion are also
 * sent.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Pythagoras.Api;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    public class PythagorasExport
    {
        public int Id { get; set; }
        public ZalsaLio.Core.Types.Enums.WorkorderStatus? WorkorderStatus { get; set; }
        public Dictionary<int, ErrandValue> ErrandValueMapExport { get; set; }
    }


    public static class PythagorasExportExtensions
    {
        /// <summary>
        /// A null status matches none of the four values, so it counts as not completed.
        /// </summary>
        public static bool IsCompleted(this PythagorasExport export)
        {
            return
                export.WorkorderStatus == ZalsaLio.Core.Types.Enums.WorkorderStatus.Completed ||
                export.WorkorderStatus == ZalsaLio.Core.Types.Enums.WorkorderStatus.ReadyForInvoice ||
                export.WorkorderStatus == ZalsaLio.Core.Types.Enums.WorkorderStatus.Invoiced ||
                export.WorkorderStatus == ZalsaLio.Core.Types.Enums.WorkorderStatus.Closed;
        }
    }
}
