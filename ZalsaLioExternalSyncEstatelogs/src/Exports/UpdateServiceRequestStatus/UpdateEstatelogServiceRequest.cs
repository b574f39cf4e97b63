/*
 * Pushes workorder status changes to Estatelogs in two passes. The first pass sends a status DTO
 * for each workorder the service reports as updated, if its status is one of the five exportable
 * ones. When UpdateTime is on, the second pass sends workorders that have new time reports, skips
 * references already sent, and sends one DTO per reference. CreateServiceRequestStatusDto builds
 * every DTO; it fetches the last time report and, with time updates on, the summed hours. Run
 * completes with a flag that tells whether either pass returned any reference.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi;
using ZalsaLio.Core.Types.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class UpdateEstatelogServiceRequest : BaseExternalSync
    {
        private readonly IWorkorderService _workorderService;
        private readonly IEstatelogsRepository _estatelogsRepository;
        private readonly IUpdateServiceRequestConfig _config;

        /// <summary>
        /// These are exactly the statuses that GetStatus in the DTO base can map. Filtering on them
        /// keeps Status from throwing when a DTO is sent; other statuses are dropped before any DTO
        /// is built.
        /// </summary>
        private static readonly WorkorderStatus[] ExportWorkorderWithStatuses = new[] { WorkorderStatus.InProgress, WorkorderStatus.OnHold, WorkorderStatus.Completed, WorkorderStatus.Cancelled, WorkorderStatus.Invoiced };

        public UpdateEstatelogServiceRequest(
            IWorkorderService workorderService,
            IEstatelogsRepository estatelogsRepository,
            IUpdateServiceRequestConfig config)
        {
            _workorderService = workorderService;
            _estatelogsRepository = estatelogsRepository;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var changesUpdateWorkorder = UpdateWorkorderChanges().ToList();
            // The first pass's references are passed in as the skip list, so a workorder updated
            // in both ways is sent only once.
            var changesTimereports = UpdateTimeReportChanges(changesUpdateWorkorder).ToList();

            changesUpdateWorkorder.AddRange(changesTimereports);

            // True when either pass returned at least one reference.
            return Completed(changesUpdateWorkorder.Any());
        }

        private IEnumerable<string> UpdateWorkorderChanges()
        {
            // The service result is materialised first, and then the status filter runs in memory.
            var updateWorkorders= _workorderService.GetExternalWorkorderUpdates(new ExternalWorkorderUpdatesModel(_config)).ToList()
                .Where(x => ExportWorkorderWithStatuses.Contains(x.Status)).ToList();

            if (!updateWorkorders.Any())
                return Enumerable.Empty<string>();

            //Update changes workorderstatus changes
            var updateStatuseList = updateWorkorders
                .Select(x => CreateServiceRequestStatusDto(x.WorkorderId, x.Status, x.ExternalReference)).ToList();

            foreach (var updateStatus in updateStatuseList)
            {
                _estatelogsRepository.UpdateServiceRequestStatus(updateStatus);
            }

            // Returned lazily, but only after every DTO has been sent; Run materialises it.
            return updateWorkorders.Select(x => x.ExternalReference);
        }

        private IEnumerable<string> UpdateTimeReportChanges(IEnumerable<string> skipExternalRefrences)
        {
            // With time updates off, time reports are ignored and only the first pass exports
            // anything.
            if (!_config.UpdateTime)
                return Enumerable.Empty<string>();

            // Each report's reference is compared against every first-pass reference, so the check
            // is linear in the skip list.
            var updateTimereports = _workorderService.GetExternalWorkorderNewTimeReports(new ExternalWorkorderNewTimeReportsModel(_config))
                .Where(x => skipExternalRefrences.All(skipExternalRefrence => skipExternalRefrence != x.ExternalReference)) //skip workorderchanges if exist
                .ToList();

            // Several reports can share a reference. Below, only the first report per reference is
            // kept, and its status must be exportable, so this pass sends at most one update per
            // reference.
            if (!updateTimereports.Any())
                return Enumerable.Empty<string>();

            // Update change from workordertimer
            var timereportStatusToUpdate = updateTimereports
                .GroupBy(x => x.ExternalReference, x => x).Select(x => x.FirstOrDefault())
                .Where(x => ExportWorkorderWithStatuses.Contains(x.WorkorderStatus))
                .Select(x => CreateServiceRequestStatusDto(x.WorkorderId, x.WorkorderStatus, x.ExternalReference)).ToList();

            if (!timereportStatusToUpdate.Any())
                return Enumerable.Empty<string>();

            foreach (var updateStatus in timereportStatusToUpdate)
            {
                _estatelogsRepository.UpdateServiceRequestStatus(updateStatus);
            }

            // Returns the reference of every fetched report, one per report, so duplicates can
            // occur; Run only checks whether any exist.
            return updateTimereports.Select(x => x.ExternalReference);
        }

        private IUpdateServiceRequestStatusDto CreateServiceRequestStatusDto(int workorderId, WorkorderStatus status, string externalReference)
        {
            // InProgress skips the last-time-report lookup, so its DTO has no message; every other
            // status carries the last report's description.
            var timereportFirstInProgress = status == WorkorderStatus.InProgress ? null : _workorderService.GetLastTimeReport(new LastTimeReportModel(workorderId));

            if (!_config.UpdateTime)
                return new UpdateServiceRequestStatusDto(timereportFirstInProgress, status, externalReference, workorderId);

            // Sums the workorder's hours for the configured article category; MinutesTakenDto
            // converts them to minutes.
            var sumArticleCategoryTime = _workorderService.SumArticleCategoryHours(new SumArticleCategoryTimeModel(workorderId, _config));

            return new MinutesTakenDto(timereportFirstInProgress, status, externalReference, sumArticleCategoryTime, workorderId);
        }
    }
}
