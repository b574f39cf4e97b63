/*
 * Tests whether a processed line's quantity still matches its tracking quantity.
 */
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public static class ExtensionMethods
    {
        /// <summary>
        /// -1 marks a line with no tracking. The comparison lifts Quantity to decimal?, so a null
        /// TrackingQuantity counts as unequal.
        /// </summary>
        public static bool HasUnmodifiedTrackingQuantity(this IProcessedTimeReportLineModelResult @this)
            => (@this.SourceTrackingId != -1) && @this.Quantity == @this.TrackingQuantity;

        /// <summary>
        /// This is the exact complement of the method above. It is true when SourceTrackingId is -1
        /// or when the quantities differ. Example: id 5 with quantities 3 and 3 gives false.
        /// </summary>
        public static bool HasModifiedQuantityOrNoTracking(this IProcessedTimeReportLineModelResult @this)
            => (@this.SourceTrackingId != -1) ? @this.Quantity != @this.TrackingQuantity : true;
    }
}
