/*
 * Describes one time report line to create. Its ids and article number are copied from a processed
 * source line. The caller supplies the quantity, coordinates, tracking quantity and an optional
 * overhead article. Every member except TrackingQuantity is fixed once the object is built.
 */
using System.Collections.Generic;
using System.Diagnostics;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    [DebuggerDisplay("SourceTimeReportLineId = {SourceTimeReportLineId}, SourceTrackingId = {SourceTrackingId}, Quantity = {Quantity}")]
    public class TimeReportLineCreateModel
    {
        /// <summary>
        /// The quantity comes from the argument, not from line.Quantity, so each part of a split
        /// line can carry its own amount. trackingQuantity and overheadArticle default to null.
        /// </summary>
        public TimeReportLineCreateModel
        (
            IProcessedTimeReportLineModelResult line,
            IEnumerable<ICoordinateModelResult> coordinates,
            decimal quantity,
            decimal? trackingQuantity = null,
            IArticleModelResult overheadArticle = null
        )
        {
            SourceTimeReportLineId = line.SourceTimeReportLineId;
            SourceTimeReportLineArticleNumber = line.SourceTimeReportLineArticleNumber;
            SourceTrackingId = line.SourceTrackingId;
            // The sequence is stored as given and not materialized, so a deferred query runs again
            // on each enumeration.
            Coordinates = coordinates;
            Quantity = quantity;
            TrackingQuantity = trackingQuantity;
            OverheadArticle = overheadArticle;
        }

        public int SourceTimeReportLineId { get; }
        public string SourceTimeReportLineArticleNumber { get; }
        public int SourceTrackingId { get; }
        public IEnumerable<ICoordinateModelResult> Coordinates { get; }
        public decimal Quantity { get; }
        /// <summary>
        /// This is the only settable member, so the tracking quantity can be assigned after the
        /// line is built.
        /// </summary>
        public decimal? TrackingQuantity { get; set; }
        public IArticleModelResult OverheadArticle { get; }
    }
}
