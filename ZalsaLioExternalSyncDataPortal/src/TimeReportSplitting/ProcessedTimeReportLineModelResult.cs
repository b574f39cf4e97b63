/*
 * Mutable carrier for one processed time report line. It holds the source workorder, report, line
 * and tracking ids, the article number, both quantities, and grouped coordinates.
 */
using System.Collections.Generic;
using System.Diagnostics;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    [DebuggerDisplay("SourceWorkorderId = {SourceWorkorderId}, SourceTimeReportId = {SourceTimeReportId}")]
    public class ProcessedTimeReportLineModelResult : IProcessedTimeReportLineModelResult
    {
        public int SourceWorkorderId { get; set; }
        public int SourceTimeReportId { get; set; }        
        public int SourceTimeReportLineId { get; set; }
        public string SourceTimeReportLineArticleNumber { get; set; }
        /// <summary>
        /// Set this to -1 for an untracked line; the extension methods test for that value.
        /// </summary>
        public int SourceTrackingId { get; set; }
        public decimal Quantity { get; set; }
        /// <summary>
        /// Nullable. A null value never equals Quantity in the extension methods, so such a line
        /// counts as modified.
        /// </summary>
        public decimal? TrackingQuantity { get; set; }
        /// <summary>
        /// Each int key maps to a collection of coordinate collections.
        /// </summary>
        public IDictionary<int, IReadOnlyCollection<IReadOnlyCollection<ICoordinateModelResult>>> CoordinateDictionary { get; set; }
    }
}
