/*
 * Pushes Melroro order changes to Planon in two passes per Run. First it sends a Planon status
 * change for each order the workorder service reports as updated under this system, adding
 * certified time report text for paused and finished ones. Then it lists Melroro orders created
 * since FetchFrom with no external system, creates a Planon order for each and stores the returned
 * order number. Every step appends to one shared StringBuilder, written as a single information
 * log entry with the duration when Run ends.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using ZalsaLio.ExternalSync.Planon.ApiClient.Export;

namespace ZalsaLio.ExternalSync.Planon.Export.Workorder
{
    public class ExportWorkorder : BaseExternalSync
    {
        private readonly ExportConfig _config;
        private readonly IPlanonApiClient _client;
        private readonly IWorkorderService _workorderService;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly ILogger<ExportWorkorder> _logger;
        /// <summary>
        /// Log buffer shared by all methods; nothing from a run is logged until Run finishes.
        /// </summary>
        private readonly StringBuilder _sb = new StringBuilder();

        public ExportWorkorder(ExportConfig config, IPlanonApiClient client, IWorkorderService workorderService, IValbeTraClient valbeTraClient, ILogger<ExportWorkorder> logger)
        {
            _config = config;
            _client = client;
            _workorderService = workorderService;
            _valbeTraClient = valbeTraClient;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            var sw = Stopwatch.StartNew();

            var hasExported = ExportWorkorderStatus();
            // ExportNewWorkorders always returns false, so the result depends only on the status
            // pass; |= still runs it.
            hasExported |= ExportNewWorkorders().GetAwaiter().GetResult();

            _sb.AppendLine($"Duration: {sw.Elapsed}");
            _logger.LogInformation(_sb.ToString());
            return Completed(hasExported);
        }

        private async Task<bool> ExportNewWorkorders()
        {
            _sb.AppendLine("    ExportNewWorkorders");
            // Selects orders created at or after FetchFrom, to the millisecond, that are not yet
            // linked to an external system.
            var filter = _config.Query.Format($"created ge {_config.FetchFrom:yyyy-MM-ddTHH:mm:ss.fff} and ExternalSystem eq null");
            const string fields = "id,description,custom8,project_customtext1,comment";
            _sb.AppendLine("        $filter: " + filter);
            var httpResponse = await _valbeTraClient.Workorder.List(1, 1000, null, filter, null, fields);
            // The TryGetValue result is ignored; a failed call is caught by the null check below.
            httpResponse.TryGetValue(out var response);
            if (response == null || response.Rows == null)
            {
                _sb.AppendLine("        Response is null!");
                return false;
            }

            var workorders = response.Rows;
            
            _sb.AppendLine($"        Count = {workorders.Count}");

            foreach (var workorder in workorders)
            {
                try
                {
                    _sb.AppendLine();
                    _sb.AppendLine($"        Id = {workorder.Id}, Status = {workorder.Status}");
                                
                    // The group falls back to the config default and, if that is also null, to an
                    // empty string in the request.
                    var group = MapPlanonGroup(workorder);

                    var endpoint = new Endpoint(_config.Url, "PlanonSuppliers/orders");
                    var request = new WorkOrderRequest
                    {
                        property = workorder.Project_CustomText1,
                        group = group ?? "",
                        description = workorder.Description,
                        comment = workorder.Comment,
                        serviceprovider_supplier = _config.Planon_ServiceProvider_Supplier,
                        external_requestor = _config.Planon_External_Requestor
                    };

                    // Each order is created synchronously, one at a time, by blocking on the
                    // Planon call.
                    var orderResponse = _client.Post<WorkOrderRequest, WorkOrderResponse>(endpoint, request).GetAwaiter().GetResult();

                    // Without an order number nothing is stored, so the order keeps no external
                    // link.
                    if (orderResponse == null || string.IsNullOrWhiteSpace(orderResponse.number))
                    {
                        _sb.AppendLine($"        ERROR!!! Response is undefined.");
                        continue;
                    }

                    // Stores the Planon order number against the Melroro order under this system's
                    // name.
                    _workorderService.SetExternalData(workorder.Id, _config.SystemName, orderResponse.number);
                    _sb.AppendLine($"        Success. ExternalReference = {orderResponse.number}");
                }
                catch (PlanonApiException ex)
                {
                    _sb.AppendLine($"        ERROR!!!");
                    _sb.AppendLine($"            StatusCode: {ex.StatusCode}, Message: {ex.Message}");
                    _sb.AppendLine($"            Response: {ex.ApiResponseMessage}");
                }
            }

            return false;
        }

        private string MapPlanonGroup(Melroro.ApiClient.Responses.WorkorderResponse workorder)
        {
            // Example: Custom8 3 with a mapping entry for 3 returns that entry; a null Custom8 or
            // one missing from Custom8GroupMapping returns DefaultPlanonGroup.
            if (workorder.Custom8.HasValue && _config.Custom8GroupMapping.TryGetValue(workorder.Custom8.Value, out var group))
            {
                _sb.AppendLine($"        Planon Group: Mapped Custom8 '{workorder.Custom8.Value}' to '{group}'");
                return group;
            }
            
            _sb.AppendLine($"        Planon Group: Custom8 '{workorder.Custom8}' has no mapping. Using Default value: '{_config.DefaultPlanonGroup}'");
            return _config.DefaultPlanonGroup;
        }

        private bool ExportWorkorderStatus()
        {
            _sb.AppendLine("    ExportWorkorderStatus");
            
            var modified = _workorderService.GetExternalWorkorderUpdates(new GetModifiedWorkordersModel(_config)).ToList();
            _sb.AppendLine($"        Count = {modified.Count}");
            // With no updates the pass reports false; once there is at least one update it returns
            // true, whatever the outcome of each Put.
            if (modified.None()) return false;
            
            foreach (var workorder in modified)
            {
                _sb.AppendLine();
                _sb.AppendLine($"        Id = {workorder.WorkorderId}, ExternalReference = {workorder.ExternalReference}, Status = {workorder.Status}");
                
                var endpoint = new Endpoint(_config.Url, "PlanonSuppliers/orders")
                {
                    WorkorderNumber = workorder.ExternalReference,
                };

                var request = new StatusRequest();
                var timeReport = string.Empty;
                
                // Time reports are fetched only for the two statuses whose comments use them.
                if (workorder.Status == WorkorderStatus.Paused || workorder.Status == WorkorderStatus.Finished)
                {
                    timeReport = FormatTimeReportDescription(workorder.WorkorderId);
                }

                // Report1, Paused, Cancelled and Finished map to the start, hold, cancel and
                // finish status segments; paused orders also send a fixed reason code and, like
                // finished ones, alert the requestor.
                switch (workorder.Status)
                {
                    case WorkorderStatus.Report1:
                        endpoint.Status = "start";
                        break;
                    
                    case WorkorderStatus.Paused:
                        endpoint.Status = "hold";
                        request.comment =
                            ("Arbetsordern är satt till vilande av underentreprenör." + Environment.NewLine +
                             timeReport).Trim();
                        request.reason = "SE_99";
                        request.alert_requestor = true;
                        break;

                    case WorkorderStatus.Cancelled:
                        endpoint.Status = "cancel";
                        request.comment = "Arbetsordern har makulerats av underentreprenör.";
                        break;
                    
                    case WorkorderStatus.Finished:
                        endpoint.Status = "finish";
                        request.comment = timeReport.Trim();
                        request.alert_requestor = true;
                        break;
                    
                    default:
                        // Any other status sends nothing and moves on to the next order.
                        continue;
                }

                try
                {
                    // The Put result is not inspected; only a PlanonApiException is recorded as an
                    // error.
                    _client.Put<StatusRequest>(endpoint, request).GetAwaiter().GetResult();
                }
                catch (PlanonApiException ex)
                {
                    _sb.AppendLine($"        ERROR!!!");
                    _sb.AppendLine($"            StatusCode: {ex.StatusCode}, Message: {ex.Message}");
                    _sb.AppendLine($"            Response: {ex.ApiResponseMessage}");
                }
            }

            return true;
        }

        /// <summary>
        /// Builds the comment text from certified time reports with a non-blank description, newest
        /// date first. Each report becomes a yyyy-MM-dd line followed by its description, with a
        /// blank line between reports; for example, two reports give date1, desc1, an empty line,
        /// date2, desc2.
        /// </summary>
        private string FormatTimeReportDescription(int workorderId)
        {
            var timeReport = _workorderService.GetCertifiedTimeReports(workorderId)
                .Where(r => !string.IsNullOrWhiteSpace(r.Description))
                .OrderByDescending(r => r.Date)
                .ToList();
            
            if (timeReport.Count == 0)
            {
                // Fallback text used when no report qualifies, so paused and finished comments are
                // never empty.
                return "Ingen tidrapport på arbetsordern.";
            }

            var sb = new StringBuilder();
            foreach (var report in timeReport)
            {
                if (sb.Length > 0)
                {
                    sb.AppendLine();
                    sb.AppendLine();
                }
                sb.AppendLine($"{report.Date:yyyy-MM-dd}");
                sb.Append(report.Description);
            }

            return sb.ToString();
        }
    }
}
