/*
 * Read-through view of a target workorder DTO. It gives the splitting logic the target's group and
 * company, its overhead distribution percentage, the minutes needed in a zone to count as work,
 * and whether the minimum is applied afterwards.
 */
using System.Diagnostics;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    [DebuggerDisplay("GroupId = {GroupId}, WorkorderId = {WorkorderId}, OH% = {OverheadDistributionPercentage}")]
    internal class TargetWorkorderModelResult : ITargetWorkorderModelResult
    {
        public TargetWorkorderModelResult(ITargetWorkorderDtoResult targetWorkorderDtoResult)
        {
            _targetWorkorderDtoResult = targetWorkorderDtoResult;
        }

        private readonly ITargetWorkorderDtoResult _targetWorkorderDtoResult;

        public int WorkorderId => _targetWorkorderDtoResult.WorkorderId;
        public int GroupId => _targetWorkorderDtoResult.GroupId;
        public decimal OverheadDistributionPercentage => _targetWorkorderDtoResult.OverheadDistributionPercentage;
        public int WorkorderCompanyId => _targetWorkorderDtoResult.WorkorderCompanyId;
        public int MinutesRequiredInZoneToRegisterAsWork => _targetWorkorderDtoResult.MinutesRequiredInZoneToRegisterAsWork;
        public bool ApplyMinimumAfterwards => _targetWorkorderDtoResult.ApplyMinimumAfterwards;
    }
}
