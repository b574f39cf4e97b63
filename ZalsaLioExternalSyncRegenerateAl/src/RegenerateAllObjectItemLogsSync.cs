/*
 * Regenerates planned log rows for scheduled object items in active projects, paging through them
 * in id order. RunTask opens one SQL connection shared by all commands, picks the schedule filter
 * by checking for the str_recurrence column, tries to build an API client, then reads the item
 * count and id range into a WorkData that every batch updates. Each page goes first to the API.
 * When there is no client or the endpoint answers 404, its items are handled here by deleting
 * status-0 logs and inserting missing dates up to a horizon about a year ahead.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;
using ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs
{
    public class RegenerateAllObjectItemLogsSync : BaseExternalSync
    {
        /// <summary>
        /// Command timeout in seconds for every SQL command made by Command, one hour each.
        /// </summary>
        const int TIMEOUT_IN_SECONDS = 3600;
        /// <summary>
        /// Rows fetched per page of items; each page is also one API request.
        /// </summary>
        const int ITEM_BATCH_SIZE = 100;
        /// <summary>
        /// Rows per insert statement; SQL Server accepts at most 1000 rows in one VALUES list, so
        /// 500 stays below that.
        /// </summary>
        const int INSERT_BATCH_SIZE = 500;
        const int MINUTES_BEFORE_PROGRESS_LOG = 15;
        /// <summary>
        /// HttpClient timeout for the API client, set through the configure callback in RunTask;
        /// one request covers a whole page of items.
        /// </summary>
        static readonly TimeSpan API_TIMEOUT = TimeSpan.FromMinutes(30);

        /// <summary>
        /// Mutable state carried through every batch: ids mark the paging position, and the
        /// counters feed the final log line.
        /// </summary>
        class WorkData
        {
            public int ItemCount { get; set; }
            public int MinItemId { get; set; }
            public int MaxItemId { get; set; }
            public int TotalProcessed { get; set; }
            public int LastProcessedId { get; set; }
            public int LogsCreated { get; set; }
            public int LogsDeleted { get; set; }
            public DateTime MaxIntervalDate { get; set; }
            public DateTime? ControlPointStartDate { get; set; }
            /// <summary>
            /// The loop in RunTask stops once a page's highest id reaches the max id counted at
            /// start, so items added later with higher ids are not picked up.
            /// </summary>
            public bool IsFinished => LastProcessedId >= MaxItemId;
        }

        /// <summary>
        /// {0} is the item id; the dates read back keep a log from being inserted twice for the
        /// same date.
        /// </summary>
        const string SELECT_EXISTING_LOG_DATES_SQL = @"
select time_interval from object_item_log where int_objectitem = {0}";

        /// <summary>
        /// Removes only rows with status 0, the status new rows are inserted with, so rows of any
        /// other status are kept.
        /// </summary>
        const string DELETE_UNPERFORMED_LOGS_SQL = @"
delete from object_item_log where int_objectitem = {0} and int_status = 0";

        /// <summary>
        /// Keyset paging: {0} is the page size, {1} the last id already handled, {2} the schedule
        /// filter; ordering by id makes each page continue right after the previous one.
        /// </summary>
        const string SELECT_BATCH_SQL = @"
select      top {0}
            i.Id                                Id,
            i.int_intervaltype                  IntervalType,
            i.int_interval                      Interval,
            i.int_weekdays                      Weekdays,
            i.int_dayofmonth                    DayOfMonth,
            i.time_from                         [From],
            i.time_to                           [To],
            i.int_period_start_day              PeriodStartDay,
            i.int_period_start_month            PeriodStartMonth,
            i.int_period_end_day                PeriodEndDay,
            i.int_period_end_month              PeriodEndMonth,
            i.int_nth_week_of_month             NthWeekOfMonth,
            i.int_due_in_days                   DueInDays,
            i.int_earliest_completion_in_days   EarliestCompletionInDays
from        project                 (nolock)    p
inner join  project_objectitem      (nolock)    pi  on  pi.int_project = p.id
inner join  objectitem              (nolock)    i   on  i.id = pi.int_objectitem
inner join  object_value            (nolock)    v   on  v.id = i.int_objectitemtype
where       p.int_status = 1
            and (v.int_no = 2 or v.int_no = 5)
            and {2}
            and i.Id > {1}
order by    i.Id";

        /// <summary>
        /// Uses the same joins and filter as the batch query, so the count and id range describe
        /// the same set of rows.
        /// </summary>
        const string SELECT_COUNT_SQL = @"
select      count(*)    itemCount,
            min(i.id)   minItemId,
            max(i.id)   maxItemId
from        project                 (nolock)    p
inner join  project_objectitem      (nolock)    pi  on  pi.int_project = p.id
inner join  objectitem              (nolock)    i   on  i.id = pi.int_objectitem
inner join  object_value            (nolock)    v   on  v.id = i.int_objectitemtype
where       p.int_status = 1
            and (v.int_no = 2 or v.int_no = 5)
            and {0}";

        const string SCHEDULE_SQL               = "(i.int_intervaltype is not null and i.int_intervaltype <> 0)";
        /// <summary>
        /// Also matches items that only have a recurrence string; used only when that column
        /// exists.
        /// </summary>
        const string SCHEDULE_WITH_RECURRENCE_SQL = "(i.str_recurrence is not null or (i.int_intervaltype is not null and i.int_intervaltype <> 0))";

        private readonly ISystemOptions _systemOptions;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ILogger<RegenerateAllObjectItemLogsSync> _logger;
        /// <summary>
        /// Reused by GenerateInsertQuery and cleared on each call, so it is not meant for
        /// concurrent use.
        /// </summary>
        private readonly StringBuilder _sb = new StringBuilder();

        /// <summary>
        /// Assigned and disposed by the using block in RunTask; every Command relies on it being
        /// open.
        /// </summary>
        private SqlConnection _sqlConnection;
        /// <summary>
        /// Null when creation failed or the API answered 404; batches then fall back to local
        /// generation.
        /// </summary>
        private ValbeTraClient _apiClient;
        /// <summary>
        /// Chosen once in RunTask and put into both the count and the batch queries.
        /// </summary>
        private string _scheduleSql = SCHEDULE_SQL;

        public RegenerateAllObjectItemLogsSync(
            ISystemOptions systemOptions,
            IHttpClientFactory httpClientFactory,
            ILogger<RegenerateAllObjectItemLogsSync> logger)
        {
            _systemOptions = systemOptions;
            _httpClientFactory = httpClientFactory;
            _logger = logger;
        }

        /// <summary>
        /// Blocks on RunTask with a token that never cancels; any exception is logged and not
        /// rethrown, and CompletedWithChanges is returned whether or not the run finished.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            try
            {
                RunTask(default(CancellationToken)).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "RegenerateAllObjectItemLogsSync: An error occured");
            }

            return CompletedWithChanges();
        }

        private async Task RunTask(CancellationToken cancellationToken)
        {
            using (_sqlConnection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                var stopwatch = Stopwatch.StartNew();
                await _sqlConnection.OpenAsync().ConfigureAwait(false);

                // col_length returns a smallint, boxed as short, when the column exists and NULL
                // (DBNull) when it does not, so the type test detects the column.
                if (await Command("select col_length('objectitem', 'str_recurrence')").ExecuteScalarAsync(cancellationToken).ConfigureAwait(false) is short)
                {
                    _scheduleSql = SCHEDULE_WITH_RECURRENCE_SQL;
                }

                // A failure here is not fatal: the client stays null and every batch is
                // regenerated by the SQL in this class.
                try
                {
                    _apiClient = await ValbeTraClient
                                       .Create(
                                           _httpClientFactory,
                                           _systemOptions,
                                           _logger,
                                           client => { client.Timeout = API_TIMEOUT; })
                                       .ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "RegenerateAllObjectItemLogsSync: The API client could not be made. The logs are made by the sync.");
                    _apiClient = null;
                }

                var data = await GetWorkData(cancellationToken).ConfigureAwait(false);

                // Horizon example: on any day in May, lastMonth falls in April; its first day plus
                // 13 months gives 1 May of next year, the bound passed to GenerateDates.
                var lastMonth = DateTime.Today.AddMonths(-1);
                data.MaxIntervalDate = new DateTime(lastMonth.Year, lastMonth.Month, 1).AddMonths(13);

                // Null when the setting is absent, blank or unparsable, which turns off the
                // lower-bound filter in ProcessObjectItem.
                data.ControlPointStartDate = await GetControlPointStartDate(cancellationToken).ConfigureAwait(false);

                _logger.LogInformation($"{nameof(RegenerateAllObjectItemLogsSync)}: Starting ... Total Count: {data.ItemCount}");
                // Progress is checked only between batches, so a progress line can come later than
                // 15 minutes by up to one batch's duration.
                var nextLog = stopwatch.Elapsed.Add(TimeSpan.FromMinutes(MINUTES_BEFORE_PROGRESS_LOG));
                while (!data.IsFinished)
                {
                    if (stopwatch.Elapsed >= nextLog)
                    {
                        _logger.LogInformation($"{nameof(RegenerateAllObjectItemLogsSync)}: Progress ... {data.TotalProcessed}/{data.ItemCount}");
                        nextLog = stopwatch.Elapsed.Add(TimeSpan.FromMinutes(MINUTES_BEFORE_PROGRESS_LOG));
                    }

                    await ProcessBatch(data, cancellationToken).ConfigureAwait(false);
                }

                _logger.LogInformation($"{nameof(RegenerateAllObjectItemLogsSync)}: Complete ... Total Processed: {data.TotalProcessed}, Logs Created: {data.LogsCreated}, Logs Deleted: {data.LogsDeleted}, Duration: {stopwatch.Elapsed}");
            }
        }

        private async Task ProcessBatch(WorkData data, CancellationToken cancellationToken)
        {
            var items = await GetBatch(data, cancellationToken);
            // An empty page, for example when items vanished after the count, forces IsFinished to
            // true so the loop ends.
            if (items.Count == 0)
            {
                data.LastProcessedId = Int32.MaxValue;
                return;
            }

            // The API call regenerates the whole page; only when it returns false are the items
            // handled one by one here.
            if (!await RegenerateWithApi(items.Select(i => i.Id).ToList()).ConfigureAwait(false))
            {
                // Items selected only for a recurrence string have no interval type and are
                // skipped in this path.
                foreach (var item in items.Where(i => i.IntervalType.HasValue && i.IntervalType != Enums.IntervalType.None))
                {
                    await ProcessObjectItem(data, item, cancellationToken).ConfigureAwait(false);
                }
            }

            // Moving the cursor to the page's highest id is what advances paging; TotalProcessed
            // counts the rows returned, whichever path handled them.
            data.LastProcessedId = items.Max(i => i.Id);
            data.TotalProcessed += items.Count;
        }

        private async Task<bool> RegenerateWithApi(List<int> ids)
        {
            if (_apiClient == null)
            {
                return false;
            }

            var response = await _apiClient.ObjectItem.GenerateLogsForItems(ids, true).ConfigureAwait(false);
            // A 404 means the endpoint is absent: the client is dropped for the rest of the run,
            // and this page and all later ones use local generation.
            if (response.StatusCode == HttpStatusCode.NotFound)
            {
                _logger.LogWarning("RegenerateAllObjectItemLogsSync: The API has no object-item/commands/generate-logs-for-items. The logs are made by the sync.");
                _apiClient = null;
                return false;
            }

            // Other failures are only logged; returning true still marks the page as handled, so
            // no local fallback runs for it.
            try
            {
                response.ThrowIfFailed();
            }
            catch (Exception e)
            {
                _logger.LogError(e, $"{nameof(RegenerateAllObjectItemLogsSync)}: The API could not regenerate the logs of object items {ids.Min()}-{ids.Max()}");
            }

            return true;
        }

        private async Task ProcessObjectItem(WorkData data, ObjectItemModel item, CancellationToken cancellationToken)
        {
            // Deleting first matters: the dates read next then hold only kept logs, so deleted
            // dates are generated again instead of counting as existing.
            data.LogsDeleted += await DeleteUnperformedLogs(item.Id, cancellationToken);

            var existingDates = await SelectExistingLogDates(item.Id, cancellationToken);

            // Example: with DueInDays 3, an interval date on the 10th gets a due date on the 13th;
            // dates before the control point start or already logged are dropped.
            var logs = item.GenerateDates(data.MaxIntervalDate)
                           .Where(d => !data.ControlPointStartDate.HasValue || d >= data.ControlPointStartDate.Value)
                           .Where(d => !existingDates.Contains(d))
                           .Select(d => new ObjectItemLogModel
                           {
                               ObjectItemId = item.Id,
                               IntervalDate = d,
                               DueDate = d.AddDays(item.DueInDays ?? 0)
                           })
                           .ToList();
            if (logs.Count == 0)
            {
                return;
            }

            // Example: 1,234 logs give three statements of 500, 500 and 234 rows.
            for (var inserted = 0; inserted < logs.Count; inserted += INSERT_BATCH_SIZE)
            {
                var insertSql = GenerateInsertQuery(logs.Skip(inserted).Take(INSERT_BATCH_SIZE).ToList());
                data.LogsCreated += await Command(insertSql).ExecuteNonQueryAsync(cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Builds one multi-row insert; every row gets status 0, date literals in yyyy-MM-dd and
        /// getdate() as its creation time.
        /// </summary>
        private string GenerateInsertQuery(List<ObjectItemLogModel> logs)
        {
            var first = true;
            _sb.Clear();
            _sb.Append("insert into object_item_log(int_objectitem, int_status, time_due, time_interval, time_created) values");
            foreach (var log in logs)
            {
                if (first)
                {
                    first = false;
                }
                else
                {
                    _sb.Append(",");
                }

                // The first row gets no leading comma, and every row starts on its own line.
                _sb.AppendLine();
                _sb.Append($"    ({log.ObjectItemId}, 0, '{log.DueDate:yyyy-MM-dd}', '{log.IntervalDate:yyyy-MM-dd}', getdate())");
            }

            return _sb.ToString();
        }

        private async Task<List<DateTime>> SelectExistingLogDates(int itemId, CancellationToken cancellationToken)
        {
            var sql = string.Format(SELECT_EXISTING_LOG_DATES_SQL, itemId);
            using (var reader = await Command(sql).ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                return await reader.Select(r => r.GetDateTime(0), cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Returns the number of rows removed, which the caller adds to LogsDeleted.
        /// </summary>
        private async Task<int> DeleteUnperformedLogs(int itemId, CancellationToken cancellationToken)
        {
            var sql = string.Format(DELETE_UNPERFORMED_LOGS_SQL, itemId);
            return await Command(sql).ExecuteNonQueryAsync(cancellationToken).ConfigureAwait(false);
        }

        private async Task<List<ObjectItemModel>> GetBatch(WorkData data, CancellationToken cancellationToken)
        {
            // Fills in the page size, the cursor id and the schedule filter.
            var sql = string.Format(SELECT_BATCH_SQL, ITEM_BATCH_SIZE, data.LastProcessedId, _scheduleSql);
            using (var reader = await Command(sql).ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                return await reader.Select(ObjectItemModel.FromDbReader, cancellationToken).ConfigureAwait(false);
            }
        }

        private async Task<DateTime?> GetControlPointStartDate(CancellationToken cancellationToken)
        {
            // The as string cast yields null for a missing row or a DBNull value, which the blank
            // check then treats as no setting.
            var value = await Command("select str_value from meta_setting where str_property = 'controlpoint_start_date'").ExecuteScalarAsync(cancellationToken).ConfigureAwait(false) as string;
            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            // TryParse uses the current culture; the time part is dropped so comparisons are by
            // day.
            if (DateTime.TryParse(value, out var date))
            {
                return date.Date;
            }

            _logger.LogWarning($"{nameof(RegenerateAllObjectItemLogsSync)}: meta_setting 'controlpoint_start_date' has an invalid date: '{value}', ignored.");
            return null;
        }

        private async Task<WorkData> GetWorkData(CancellationToken cancellationToken)
        {
            var sql = string.Format(SELECT_COUNT_SQL, _scheduleSql);
            using (var row = await Command(sql).ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                // An aggregate query without grouping returns one row, so the throw below guards
                // only an empty result.
                if (await row.ReadAsync(cancellationToken))
                {
                    return new WorkData
                    {
                        ItemCount = row.GetInt32(0),
                        MinItemId = row.GetInt32(1),
                        MaxItemId = row.GetInt32(2),
                    };
                }
            }

            throw new InvalidOperationException("Could not retrieve total count");
        }

        private SqlCommand Command(string sql)
        {
            // Every command shares the one open connection and gets the one-hour timeout.
            return new SqlCommand(sql, _sqlConnection) {CommandTimeout = TIMEOUT_IN_SECONDS};
        }
    }
}
