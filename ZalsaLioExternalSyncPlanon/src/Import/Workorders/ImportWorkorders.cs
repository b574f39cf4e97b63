/*
 * Imports Planon workorders into the target system. It fetches the summaries changed since the
 * fetch time, loads each order in full, filters by status, normalizes the property code and start
 * date, imports the order, then adds its comments and attachments. Every async call is blocked on
 * synchronously. If a single order cannot be fetched, the error is logged, the order number is
 * collected, and the run goes on. Any other exception while handling an order is logged as
 * critical and rethrown, ending the run. The result says whether data was imported and whether the
 * sync time may move.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.Planon.ApiClient;
using ZalsaLio.ExternalSync.Planon.ApiClient.Import;
using Melroro.ApiClient.Api.Entities.Workorder.Commands.AddComment;
using Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.Planon.Import.Workorders;

public class ImportWorkorders : BaseExternalSync
{
    private readonly ImportWorkordersConfig _config;
    private readonly IPlanonApiClient _planon;
    private readonly IValbeTraClient _melroro;
    private readonly ILogger<ImportWorkorders> _logger;
    /// <summary>
    /// Compared with the upper-cased configured workorder type, so the match ignores case.
    /// </summary>
    private const string SCHEDULED_TYPE = "SCHEDULED";

    public ImportWorkorders(ImportWorkordersConfig config, IPlanonApiClient planon, IValbeTraClient melroro, ILogger<ImportWorkorders> logger)
    {
        _config = config;
        _planon = planon;
        _melroro = melroro;
        _logger = logger;
    }
    public override IExternalSyncResult Run()
    {
        // The list request carries the fetch time and the configured type. The detail requests
        // inside the loop carry only the order number.
        var endpoint = new Endpoint(_config.Url, "PlanonSuppliers/orders")
        {
            LastModified = _config.FetchFrom,
            Type = _config.WorkorderType
        };

        var workorderSummaries = _planon.Get<WorkorderSummary[]>(endpoint).GetAwaiter().GetResult();
        var anyImportedWorkorders = false;

        // An empty list ends the run early, with nothing imported.
        if (workorderSummaries.None())
            return Completed(importedData: false);

        // Scheduled orders are taken only once their start date is today or earlier. Later ones
        // are left for a future run, so the sync time then stays where it is and lists them again.
        var anyScheduledLater = false;
        // A null workorder type skips the scheduling filter altogether.
        if (_config.WorkorderType?.ToUpper() == SCHEDULED_TYPE)
        {
            anyScheduledLater = workorderSummaries.Any(x => x.start_date > DateTime.Today);
            workorderSummaries = workorderSummaries.Where(x => x.start_date <= DateTime.Today).ToArray();
        }

        var failedWorkorders = new List<string>();

        foreach (var workorder in workorderSummaries)
        {
            endpoint = new Endpoint(_config.Url, "PlanonSuppliers/orders")
            {
                WorkorderNumber = workorder.number,
            };

            Workorder workorderDetails;
            try
            {
                // Only PlanonApiException is caught here. Any other exception from the fetch
                // leaves Run uncaught.
                workorderDetails = _planon.Get<Workorder>(endpoint).GetAwaiter().GetResult();
            }
            catch (PlanonApiException ex)
            {
                _logger.LogError(ex, "Could not fetch workorder {WorkorderNumber} from Planon, skipping it", workorder.number);
                failedWorkorders.Add(workorder.number);
                continue;
            }

            try
            {
                // Only the first three characters of the status are compared, upper-cased.
                // "Accepted" becomes "ACC", and "OK" is compared whole. A null status becomes "",
                // which never matches, because the parsed status list has no blank entries. A
                // filtered-out order does not count as imported.
                if (_config.WorkorderStatuses.Count > 0)
                {
                    var workorderStatus = workorderDetails.status is { Length: > 3 } status
                        ? status.Substring(0, 3).ToUpperInvariant()
                        : workorderDetails.status?.ToUpperInvariant() ?? "";
                    if (!_config.WorkorderStatuses.Contains(workorderStatus))
                        continue;
                }

                NormalizeWorkorder(workorderDetails, _config);
                var melroroWorkorder = ImportWorkorder(workorderDetails);
                // A failed import returns null, and the order is skipped without counting as
                // imported.
                if (melroroWorkorder is null)
                    continue;

                ImportComments(workorderDetails, melroroWorkorder).GetAwaiter().GetResult();
                ImportAttachments(workorderDetails, melroroWorkorder).GetAwaiter().GetResult();
            }
            catch
            {
                _logger.LogCritical("Unknown error in Planon when iterating over workorder " + workorder.number);
                throw;
            }

            // Set only after the import, comments and attachments have all finished for at least
            // one order.
            anyImportedWorkorders = true;
        }

        // Only the success branch asks for the sync time to be taken from the run start, and moves it
        // only when no scheduled order was left for later. A fetch failure reports the order numbers instead.
        return failedWorkorders.Any()
            ? Completed(
                false,
                options => options.ReportError($"Could not fetch workorders from Planon: {string.Join(", ", failedWorkorders)}"))
            : Completed(anyImportedWorkorders && !anyScheduledLater,
                options => options.SyncTimeFromRunStart());
    }
    /// <summary>
    /// Sends the normalized order with the company, project and update settings from the
    /// configuration. Run skips the order when this returns null.
    /// </summary>
    private ImportWorkorderResponse ImportWorkorder(Workorder workorderDetails)
    {
        var request = new ImportWorkorderCommand
        {
            CompanyId = _config.CompanyId,
            DefaultProject = _config.DefaultProject,
            ExistingProjectRequired = _config.ExistingProjectRequired,
            ExternalSystem = _config.SystemName,
            UpdateIfExists = _config.UpdateIfWorkorderAlreadyExists,
            Data = workorderDetails
        };

        _melroro.Workorder.Import(request).GetAwaiter().GetResult().TryGetValue(out var melroroWorkorder);

        return melroroWorkorder;
    }

    /// <summary>
    /// Changes the order in place. A missing start date falls back to the reported date.
    /// </summary>
    public static void NormalizeWorkorder(Workorder workorder, ImportWorkordersConfig config)
    {
        NormalizeWorkorderPropertyCode(workorder, config);

        workorder.start_date = workorder.start_date ?? workorder.reported_on;
    }

    /// <summary>
    /// Codes with more than three dash-separated parts are cut to four parts, and the fourth part
    /// is cut to four characters. For example, "ab-12-cd-56789-x" becomes "AB-12-CD-5678". The
    /// result is rebuilt from the upper-cased parts. Codes in the exclusion list, compared
    /// upper-cased, and codes with three parts or fewer keep their original text and case.
    /// </summary>
    public static void NormalizeWorkorderPropertyCode(Workorder workorder, ImportWorkordersConfig config)
    {
        if (string.IsNullOrWhiteSpace(workorder.property?.code))
            return;

        var originalPropertyCode = workorder.property.code.ToUpperInvariant();
        var address = originalPropertyCode.Split('-');
        var propertyCode = workorder.property.code;

        if (address.Length > 3 && !config.BuildingsExcludedFromTrimming.Contains(originalPropertyCode))
        {
            var fourthParameter = address[3];
            var fourthParameterTruncated = fourthParameter.Length > 4 ? fourthParameter.Substring(0, 4) : fourthParameter;

            propertyCode = $"{address[0]}-{address[1]}-{address[2]}-{fourthParameterTruncated}";
        }

        workorder.property.code = propertyCode;
    }

    private async Task ImportComments(Workorder workorderDetails, ImportWorkorderResponse importedWorkorder)
    {
        try
        {
            foreach (var comment in workorderDetails.comments)
            {
                // Comments whose date cannot be parsed are skipped. An hour is added before
                // comparing with the fetch time, so a comment at 09:30 counts as 10:30 and is
                // added if the fetch time is 10:30 or earlier.
                if (DateTime.TryParse(comment.start_date, out var date))
                {
                    date = date.AddHours(1);

                    if (date >= _config.FetchFrom && importedWorkorder.Data is not null)
                    {
                        var addComment = new CommentsAddCommand
                        {
                            content = comment.comment + " - " + comment.inserted_by
                        };

                        // The content is the comment text followed by " - " and its author. The
                        // client call is named to add only comments that are not already there.
                        await _melroro.Workorder.CommentsAddIfNotExists(importedWorkorder.Data.Id, addComment);
                    }
                }
            }
        }
        catch
        {
            _logger.LogCritical("Importing comments failed for workorder " + workorderDetails.number);
            throw;
        }

    }

    private async Task ImportAttachments(Workorder workorderDetails, ImportWorkorderResponse importedWorkorder)
    {
        try
        {
            var files = new List<(string, string)>();

            // Collects (filename, base64 payload) pairs and uploads them in one call. Nothing is
            // uploaded when there are no attachments or the import response has no data.
            foreach (var attachment in workorderDetails.attachments)
            {
                files.Add((attachment.filename, ExtractBase64String(attachment.data)));
            }

            if (files.Count > 0 && importedWorkorder.Data is not null)
                await _melroro.Workorder.FilesUploadIfNotExists(importedWorkorder.Data.Id, "filer/", files);
        }
        catch
        {
            _logger.LogCritical("Importing attachments failed");
            throw;
        }
    }

    /// <summary>
    /// Returns everything after the first comma, so "data:image/png;base64,AAAA" gives "AAAA".
    /// Throws ArgumentException when there is no comma.
    /// </summary>
    private static string ExtractBase64String(string dataUri)
    {
        var commaIndex = dataUri.IndexOf(',');

        if (commaIndex < 0)
            throw new ArgumentException("Invalid data URI format", nameof(dataUri));

        return dataUri.Substring(commaIndex + 1);
    }
}
