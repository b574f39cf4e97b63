/*
 * Holds the three workorder values the export reads back, filled by mappings keyed on these
 * property names.
 */
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public class ExportAterrapportering
    {
        public DateTime? ChangedToCompleted { get; set; }
        public WorkorderStatus WorkorderStatus { get; set; }
        public string ExternalReference { get; set; }
    }
}
