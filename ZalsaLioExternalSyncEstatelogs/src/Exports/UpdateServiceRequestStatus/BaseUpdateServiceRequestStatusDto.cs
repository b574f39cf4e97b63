/*
 * Holds the values sent to Estatelogs when a service request's status changes: the external
 * reference, the workorder id as a string, a lowercase status word, and the last time report's
 * description as the message. Subclasses supply MinutesTaken. Status is mapped from the stored
 * enum on every read, so an unmapped status throws only when Status is read, not when the object
 * is built.
 */
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public abstract class BaseUpdateServiceRequestStatusDto : IUpdateServiceRequestStatusDto
    {
        private readonly ILastTimeReportModelResult _lastTimeReportModel;
        private readonly WorkorderStatus _status;

        public abstract int? MinutesTaken { get; }

        public string ExternalReference { get; }
        public string Status => GetStatus(_status);
        /// <summary>
        /// Null when no last time report was passed in; CreateServiceRequestStatusDto passes null
        /// for InProgress workorders.
        /// </summary>
        public string Message => _lastTimeReportModel?.Description;
        public string WorkorderId { get; }

        protected BaseUpdateServiceRequestStatusDto(
            ILastTimeReportModelResult lastTimeReportModel,
            WorkorderStatus status,
            string externalReference,
            int id)
        {
            _lastTimeReportModel = lastTimeReportModel;
            _status = status;
            ExternalReference = externalReference;
            WorkorderId = $"{id}";
        }

        private string GetStatus(WorkorderStatus workorderModelStatus)
        {
            switch (workorderModelStatus)
            {
                // Invoiced is sent as completed, so the remote side sees these two statuses the
                // same way.
                case WorkorderStatus.Completed:
                case WorkorderStatus.Invoiced:
                    return "completed";
                case WorkorderStatus.Cancelled:
                    return "cancelled";
                case WorkorderStatus.InProgress:
                    return "inprogress";
                case WorkorderStatus.OnHold:
                    return "onhold";
                default:
                    // Raised for any status not listed above, including when the Status property
                    // is read.
                    throw new ArgumentOutOfRangeException(nameof(workorderModelStatus), workorderModelStatus, null);
            }
        }
    }
}
