/*
 * Status update input built from a workorder's last time report, status, external reference and
 * id. It passes all of these to the base and changes only MinutesTaken.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus;

public class UpdateServiceRequestStatusDto : BaseUpdateServiceRequestStatusDto
{
    public UpdateServiceRequestStatusDto(
        ILastTimeReportModelResult lastTimeReportModel,
        WorkorderStatus status,
        string externalReference,
        int workorderId)
        : base(lastTimeReportModel, status, externalReference, workorderId)
    { }

    /// <summary>
    /// Always null, whatever the time report holds.
    /// </summary>
    public override int? MinutesTaken => default;
}
