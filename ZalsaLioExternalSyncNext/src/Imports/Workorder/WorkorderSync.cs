/*
 * Imports work orders, and optionally additional work orders, from the Next API for one company.
 * Each path fetches orders changed since FetchFrom, with the start moved back one month when
 * Resync is set. It then looks up each order's status and its project's status, mostly in batches
 * of up to 100 ids. An order is flagged Invoiced when either its own status code or its project's
 * status code is in WorkorderInvoicedStatuses. Every order is then imported, and Run reports
 * changes when at least one import succeeded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.ExternalSync.Next.ApiClient;
using ZalsaLio.ExternalSync.Next.Imports.Status;

namespace ZalsaLio.ExternalSync.Next.Imports.Workorder
{
    public class WorkorderSync : BaseExternalSync
    {
        private readonly NextApi _nextApi;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly NextSyncConfig _config;

        public WorkorderSync(
            NextApi nextApi,
            IWorkorderImportService workorderImportService,
            NextSyncConfig config
        )
        {
            _nextApi = nextApi;
            _workorderImportService = workorderImportService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // The |= on the next step always calls ImportAdditionalWorkorders, so the additional
            // path runs even when this one already found changes.
            var importedWorkorders = ImportWorkorders();
            
            if (_config.ImportAdditionalWorkorders)
                importedWorkorders |= ImportAdditionalWorkorders();
            
            // NoChanges covers both an empty fetch and a fetch where no import reported Success.
            if (!importedWorkorders)
                return NoChanges();

            return CompletedWithChanges();
        }

        private bool ImportWorkorders()
        {
            var fetchFrom = _config.FetchFrom;
            if (_config.Resync)
            {
                // Resync widens the window by one calendar month using DateTime.AddMonths, so
                // recent changes are fetched again.
                fetchFrom = fetchFrom.AddMonths(-1);
            }

            var workorders = _nextApi.GetWorkOrders(fetchFrom);

            // Returning early avoids all status and project calls when nothing was fetched.
            if (workorders.None())
                return false;

            var statuses = GetWorkorderStatusesByBatches(workorders.Select(x => x.StatusId));
            var projects = _nextApi.GetProjectsById(workorders.Select(x => x.ProjectId).Distinct());

            // Project status ids are grouped by position, with indexes 0–99 in group 0 and 100–199
            // in group 1. For example, 250 projects give batches of 100, 100 and 50. Ids are not
            // deduplicated here.
            var batchindex = projects
                .Select(x => x.StatusId)
                .Select((id, index) => (id, index)).GroupBy(x => x.index / 100)
                .Select(group => group.Select(x => x.id));

            var projectStatuses = new List<NextProjectStatus>();
            foreach (var batch in batchindex)
            {
                var batchStatuses = _nextApi.GetProjectStatusesById(batch);
                projectStatuses.AddRange(batchStatuses);
            }

            foreach (var workorder in workorders)
            {
                // The order's own status is checked first, and a match skips the project lookup
                // through continue.
                var statusCode = statuses.FirstOrDefault(x => x.Id == workorder.StatusId).Code;
                if (_config.WorkorderInvoicedStatuses.Contains(statusCode))
                {
                    workorder.Invoiced = true;
                    continue;
                }

                var projectId = workorder.ProjectId;
                // The project status only matters when the order's own status code is not an
                // invoiced one.
                var projectStatusId = projects.FirstOrDefault(x => x.Id == projectId).StatusId;

                var projectStatusCode = projectStatuses.FirstOrDefault(x => x.Id == projectStatusId).Code;
                if (_config.WorkorderInvoicedStatuses.Contains(projectStatusCode))
                {
                    workorder.Invoiced = true;
                }
            }

            var result = false;
            // Every order is imported, flagged or not, and the result becomes true once any import
            // reports Success.
            foreach (var importedNextWorkorder in workorders)
            {
                result |= _workorderImportService
                    .Import(new NextWorkOrderMapping(importedNextWorkorder) { CompanyId = _config.CompanyId })
                    .Success;
            }

            return result;
        }

        /// <summary>
        /// Removes duplicate ids, then requests statuses 100 ids at a time. For example, 230
        /// distinct ids take three calls of 100, 100 and 30, each followed by a 200 ms blocking
        /// wait.
        /// </summary>
        private List<NextWorkorderStatus> GetWorkorderStatusesByBatches(IEnumerable<int> statuses)
        {
            var statusList = statuses.Distinct().ToList();
            var selectedStatus = new List<NextWorkorderStatus>();

            for (int i = 0; i < statusList.Count; i += 100)
            {
                var batchOfIds = statusList.Skip(i).Take(100);

                var batchStatuses = _nextApi.GetWorkorderStatuses(batchOfIds);
                selectedStatus.AddRange(batchStatuses);

                // Wait() blocks the calling thread, and the pause also follows the last batch.
                Task.Delay(200).Wait();
            }

            return selectedStatus;
        }


        /// <summary>
        /// Follows the same steps as ImportWorkorders, but for additional work orders, imported
        /// through NextExtraWorkOrderMapping.
        /// </summary>
        private bool ImportAdditionalWorkorders()
        {
            var fetchFrom = _config.FetchFrom;
            if (_config.Resync)
            {
                fetchFrom = fetchFrom.AddMonths(-1);
            }

            var workorders = _nextApi.GetAdditionalWorkOrders(fetchFrom);

            if (workorders.None())
                return false;

            // Unlike the regular path, all status ids go out in a single call, without
            // deduplication or batching.
            var statuses = _nextApi.GetWorkorderStatuses(workorders.Select(x => x.StatusId));
            var projects = _nextApi.GetProjectsById(workorders.Select(x => x.ProjectId).Distinct());

            var batchindex = projects
                .Select(x => x.StatusId)
                .Select((id, index) => (id, index)).GroupBy(x => x.index / 100)
                .Select(group => group.Select(x => x.id));

            var projectStatuses = new List<NextProjectStatus>();
            foreach (var batch in batchindex)
            {
                var batchStatuses = _nextApi.GetProjectStatusesById(batch);
                projectStatuses.AddRange(batchStatuses);
            }

            // This uses the same invoiced rule as the regular path: the order's own status first,
            // then its project's status.
            foreach (var workorder in workorders)
            {
                var statusCode = statuses.FirstOrDefault(x => x.Id == workorder.StatusId).Code;
                if (_config.WorkorderInvoicedStatuses.Contains(statusCode))
                {
                    workorder.Invoiced = true;
                    continue;
                }

                var projectId = workorder.ProjectId;
                var projectStatusId = projects.FirstOrDefault(x => x.Id == projectId).StatusId;

                var projectStatusCode = projectStatuses.FirstOrDefault(x => x.Id == projectStatusId).Code;
                if (_config.WorkorderInvoicedStatuses.Contains(projectStatusCode))
                {
                    workorder.Invoiced = true;
                }
            }

            var result = false;
            foreach (var importedNextWorkorder in workorders)
            {
                // Additional orders use NextExtraWorkOrderMapping, and success is combined the
                // same way as in the regular path.
                result |= _workorderImportService
                    .Import(new NextExtraWorkOrderMapping(importedNextWorkorder) { CompanyId = _config.CompanyId })
                    .Success;
            }

            return result;
        }
    }
}
