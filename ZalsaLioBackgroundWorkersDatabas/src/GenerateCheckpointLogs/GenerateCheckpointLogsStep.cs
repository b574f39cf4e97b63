/*
 * Finds object items whose object_value int_no is 2 or 5, that belong to an ongoing project or to
 * none, that have a schedule, and whose latest log is missing or before the 13-month horizon, and
 * makes their missing object_item_log rows. Run opens one SqlConnection, which every query reaches
 * through Command. It reads the control point start date, picks the schedule filter and tries to
 * make the API client. Then it counts the items and loops ProcessBatch, which pages ids by Id
 * after _lastProcessedId and sends each page to the API command. It makes the logs itself when the
 * API client could not be made or answers 404. The connection and the totals are fields that Run
 * resets, so one instance serves one Run at a time.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.Configuration;
using Melroro.ApiClient.Client;
using System.Net.Http;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GenerateCheckpointLogs
{
    public class GenerateCheckpointLogsStep: IGenerateCheckpointLogsStep
    {
        /// <summary>
        /// Command timeout for every SQL statement, in seconds: 60 * 60 = 3600, one hour.
        /// </summary>
        private const int TIMEOUT_IN_SECONDS = 60 * 60;
        /// <summary>
        /// Page size: each batch holds at most 100 ids, and a page that comes back with fewer ends
        /// the loop.
        /// </summary>
        private const int BATCH_SIZE = 100;

        // API calls are HTTP round trips; they get a timeout of their own, well above the single request default.
        private static readonly TimeSpan API_TIMEOUT = TimeSpan.FromMinutes(10);

        // スケジュールが定義されていないアイテムは除外する（繰り返しチェックポイントのセマンティクス）。
        private const string SCHEDULE_SQL = "(i.int_intervaltype is not null and i.int_intervaltype <> 0)";
        /// <summary>
        /// Chosen when objectitem has str_recurrence: an item with a recurrence string counts as
        /// scheduled even without an interval type.
        /// </summary>
        private const string SCHEDULE_WITH_RECURRENCE_SQL = "(i.str_recurrence is not null or (i.int_intervaltype is not null and i.int_intervaltype <> 0))";

        // アイテムを１件ずつ（ラウンドトリップが数万回）引くのではなく、Id 順でページングして
        // バッチに分ける。
        // {1}: 前のバッチで最後に処理した Id より後を引く条件。
        // {2}: ScheduleSql / ScheduleWithRecurrenceSql（recurrence カラムの有無で）。
        private const string SELECT_PAGE_SQL = @"
with LastLog as (
    select      'Id'            = l.int_objectitem,
                'MaxLogDate'    = max(l.time_interval)
    from        object_item_log     (nolock)    l
    group by    l.int_objectitem
)
select      top {0}
            i.Id                                Id
from        objectitem      (nolock)    i
inner join  object_value    (nolock)    v   on  v.id = i.int_objectitemtype
left join   LastLog                     l   on  l.Id = i.Id
where       (v.int_no = 2 or v.int_no = 5)
            and " + ONGOING_PROJECT_OR_NO_PROJECT_SQL + @"
            and {2}
            and (l.MaxLogDate is null or l.MaxLogDate < dateadd(month, 13, getdate()))
			{1}
order by    i.Id";

        /// <summary>
        /// Loads the schedule fields for one batch in the fallback path; {0} is the comma-joined id
        /// list, and MaxLogDate is the item's latest log interval, so generation can resume after
        /// it.
        /// </summary>
        private const string SELECT_ITEMS_SQL = @"
select      i.Id                                Id,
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
            i.int_earliest_completion_in_days   EarliestCompletionInDays,
            (select max(l.time_interval) from object_item_log (nolock) l where l.int_objectitem = i.Id) MaxLogDate
from        objectitem      (nolock)    i
where       i.Id in ({0})
order by    i.Id";

        // 総件数の数え方を SELECT_PAGE_SQL（バッチの母集合）と揃える。
        private const string SELECT_COUNT_SQL = @"
with LastLog as (
    select      'Id'                = l.int_objectitem,
                'MaxLogDate'        = max(l.time_interval)
    from        object_item_log     (nolock)    l
    group by    l.int_objectitem
)
select      count(*)
from        objectitem      (nolock)    i
inner join  object_value    (nolock)    v   on  v.id = i.int_objectitemtype
left join   LastLog                     l   on  l.Id = i.Id
where      (v.int_no = 2 or v.int_no = 5)
            and " + ONGOING_PROJECT_OR_NO_PROJECT_SQL + @"
            and {0}
            and (l.MaxLogDate is null or l.MaxLogDate < dateadd(month, 13, getdate()))";

        /// <summary>
        /// Keeps an item linked to at least one project that is missing or has status 1, or an item
        /// linked to no project at all; the page and count queries both embed it, so they select
        /// the same set.
        /// </summary>
        private const string ONGOING_PROJECT_OR_NO_PROJECT_SQL = @"(
                exists (
                    select      1
                    from        project_objectitem (nolock) pi
                    left join   project            (nolock) p   on  p.id = pi.int_project
                    where       pi.int_objectitem = i.id
                                and (p.id is null or p.int_status = 1))
                or not exists (
                    select      1
                    from        project_objectitem (nolock) pi
                    where       pi.int_objectitem = i.id)
            )";

        /// <summary>
        /// Reused by GenerateInsertQuery, which clears it on each call, so the instance builds one
        /// insert at a time.
        /// </summary>
        private readonly StringBuilder _sb = new StringBuilder();

        private readonly ISystemOptions _systemOptions;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ILogger<GenerateCheckpointLogsStep> _logger;

        /// <summary>
        /// Set by Run and used by Command for every query; the using in Run disposes it at the end.
        /// </summary>
        private SqlConnection _sqlConnection;
        private MaintenanceLog _log;
        /// <summary>
        /// Highest id of the last fetched page, moved on even after a failed batch, so GetBatch
        /// never returns an id twice in a run.
        /// </summary>
        private int? _lastProcessedId;
        /// <summary>
        /// Earliest date the fallback may generate from; null when the meta_setting is unset or not
        /// a date.
        /// </summary>
        private DateTime? _controlPointStartDate;
        private string _scheduleSql;
        /// <summary>
        /// True while the API client exists and has not answered 404; once false it stays false for
        /// the rest of the run.
        /// </summary>
        private bool _apiHasCommand;
        /// <summary>
        /// Totals for the final report; Run sets each of them to zero before the first batch.
        /// </summary>
        private int _itemCount;
        private int _logCount;
        private int _failedBatches;
        /// <summary>
        /// Counts batches made by GenerateLogsInService, including a batch whose API call answered
        /// 404.
        /// </summary>
        private int _serviceBatches;
        private int _batchCount;

        public GenerateCheckpointLogsStep(ISystemOptions systemOptions, IHttpClientFactory httpClientFactory, ILogger<GenerateCheckpointLogsStep> logger)
        {
            _systemOptions = systemOptions;
            _httpClientFactory = httpClientFactory;
            _logger = logger;
        }

        public string
            Name => "GenerateCheckpointLogs";

        public async System.Threading.Tasks.Task Run(MaintenanceLog log)
        {
            _log = log;
            _itemCount = 0;
            _logCount = 0;
            _failedBatches = 0;
            _serviceBatches = 0;
            _batchCount = 0;

            // Every command made by Command runs on this connection, so the queries run one after
            // another on it.
            using (_sqlConnection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                await _sqlConnection.OpenAsync().ConfigureAwait(false);

                _controlPointStartDate = await GetControlPointStartDate().ConfigureAwait(false);

                // Both settings must be read before any count or page query, because _scheduleSql
                // is formatted into them.
                bool hasRecurrenceColumn = await HasRecurrenceColumn().ConfigureAwait(false);

                _scheduleSql = hasRecurrenceColumn ? SCHEDULE_WITH_RECURRENCE_SQL : SCHEDULE_SQL;

                // Best effort: if the API cannot be reached at all, make the logs in the service as a fallback,
                // so that a broken API never stops checkpoints from being generated.
                ValbeTraClient apiClient = null;
                try
                {
                    apiClient = await ValbeTraClient.Create(
                        _httpClientFactory,
                        _systemOptions,
                        _logger,
                        client => client.Timeout = API_TIMEOUT).ConfigureAwait(false);
                    _apiHasCommand = true;
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, $"{nameof(GenerateCheckpointLogsStep)}: The API client could not be made. The logs are made by the service.");
                    log.Warning($"The API client could not be made ({ex.Message}). The logs are made by the service.");
                    _apiHasCommand = false;
                }

                // The total is only for progress: 250 items gives Ceiling(2.5) = 3 batches; the
                // loop does not use it and stops on a short page instead.
                var totalCount = await GetTotalCount().ConfigureAwait(false);
                var totalBatches = (int)Math.Ceiling(totalCount / (double)BATCH_SIZE);
                log.Line($"Items to examine: {totalCount} in {totalBatches} batches of {BATCH_SIZE}");

                var batchNumber = 1;
                // Null makes the first page start at the lowest id.
                _lastProcessedId = null;

                // With exactly 200 items, the second page is full, so a third call fetches an
                // empty page and returns false.
                while (await ProcessBatch(apiClient, batchNumber).ConfigureAwait(false))
                {
                    batchNumber++;
                }

                log.Line($"Batches: {_batchCount}, items with new logs: {_itemCount}, logs created: {_logCount}, failed batches: {_failedBatches}");

                if (_serviceBatches > 0)
                {
                    log.Line($"Batches made by the service in place of the API: {_serviceBatches}");
                }
            }
        }

        // 1バッチ処理して、これ以上続けるかどうかを返す。
        // availability: 1バッチが失敗しても次のバッチ以降は進める。
        private async System.Threading.Tasks.Task<bool> ProcessBatch(ValbeTraClient apiClient, int batchNumber)
        {
            // ID順のページングなので、終わったバッチは二度と現れない。
            var ids = await GetBatch(_lastProcessedId).ConfigureAwait(false);
            // Empty page: nothing is counted and the loop ends.
            if (ids.Count == 0)
            {
                return false;
            }

            _batchCount++;

            try
            {
                if (_apiHasCommand)
                {
                    // The whole id list goes in one call; on 404 nothing is counted and the same
                    // batch falls through to the service path below.
                    var response = await apiClient.ObjectItem.GenerateLogsForItems(ids).ConfigureAwait(false);
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        // The API predates /object-item/commands/generate-logs-for-items. The logs are made by the service.
                        _log.Warning("The API has no object-item/commands/generate-logs-for-items. The logs are made by the service.");
                        _apiHasCommand = false;
                    }
                    else
                    {
                        // Any exception here lands in the catch and counts as a failed batch; a
                        // null Result adds zero to both totals.
                        var result = response.ThrowIfFailed().Result;
                        _itemCount += result?.Items ?? 0;
                        _logCount += result?.LogsCreated ?? 0;
                    }
                }

                // Checked again after the API branch so that a batch whose call answered 404 is
                // still made here, and every later batch comes straight here.
                if (!_apiHasCommand)
                {
                    await GenerateLogsInService(ids).ConfigureAwait(false);
                    _serviceBatches++;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed so later batches still run; the items of
                // this batch are not tried again in this run.
                _failedBatches++;
                _logger.LogError(ex, $"{nameof(GenerateCheckpointLogsStep)}: Batch {batchNumber} (object items {ids.Min()}-{ids.Max()}) failed");
                _log.Warning($"Batch {batchNumber} (object items {ids.Min()}-{ids.Max()}) failed: {ex.GetType().Name}: {ex.Message}");
            }

            // Moves past this page even when it failed, so the next GetBatch starts after
            // ids.Max().
            _lastProcessedId = ids.Max();

            // A full page of 100 may have more after it; a shorter page is the last one.
            return ids.Count == BATCH_SIZE;
        }

        // Fallback for when the API is not reachable at all: make the logs in the service.
        private async System.Threading.Tasks.Task GenerateLogsInService(List<int> ids)
        {
            // The window starts on the first day of last month and runs 13 months: today 15 March
            // gives 1 February to 1 March of next year.
            var today = DateTime.Today;
            var intervalStart = new DateTime(today.Year, today.Month, 1).AddMonths(-1);
            var intervalEnd = intervalStart.AddMonths(13);

            // supervisor_client_controlpoint: 生成開始日より前の区間の忘れはチェックしない。
            if (_controlPointStartDate.HasValue && _controlPointStartDate.Value > intervalStart)
            {
                // With a start date of 10 February and a window from 1 February, generation starts
                // on 10 February.
                intervalStart = _controlPointStartDate.Value;
            }

            // Reads the whole batch in one query; the finally disposes the command even when
            // reading throws.
            SqlCommand command = Command(string.Format(SELECT_ITEMS_SQL, string.Join(",", ids)));
            List<ObjectItemModel> items;
            try
            {
                using (SqlDataReader reader = await command.ExecuteReaderAsync().ConfigureAwait(false))
                {
                    items = await reader.Select(ObjectItemModel.FromDbReader).ConfigureAwait(false);
                }
            }
            finally
            {
                command?.Dispose();
            }

            foreach (var item in items)
            {
                // 直近ログがある箇所から生成するので、１３ヶ月を超えての遡りはない。
                var generateFrom = item.MaxLogDate.HasValue && item.MaxLogDate.Value > intervalStart
                    ? item.MaxLogDate.Value.AddDays(1)
                    : intervalStart;

                // An item whose MaxLogDate is 20 February, after a window start of 1 February,
                // starts on 21 February. Each date GenerateDates returns becomes a log due
                // DueInDays days later, or on the same day when DueInDays is null.
                var logs = item.GenerateDates(generateFrom, intervalEnd)
                               .Select(date => new ObjectItemLogModel
                               {
                                   ObjectItemId = item.Id,
                                   IntervalDate = date,
                                   DueDate = date.AddDays(item.DueInDays ?? 0),
                               })
                               .ToList();
                // An item with no dates gets no insert and is not counted.
                if (!logs.Any())
                {
                    continue;
                }

                _itemCount++;
                _logCount += logs.Count;

                // One insert per item, with no transaction around them: a failure keeps the logs
                // of earlier items and sends the exception to the catch in ProcessBatch.
                command = Command(GenerateInsertQuery(logs));
                try
                {
                    await command.ExecuteNonQueryAsync().ConfigureAwait(false);
                }
                finally
                {
                    command?.Dispose();
                }
            }
        }

        /// <summary>
        /// Builds one insert from a values list: each log becomes a row of item id, due date and
        /// interval date as yyyy-MM-dd, with status 0 and both timestamps from getdate(). The not
        /// exists filter skips a row whose item already has a log on that interval date, so a rerun
        /// adds no duplicate for the same date. GenerateLogsInService passes only non-empty lists.
        /// </summary>
        private string GenerateInsertQuery(List<ObjectItemLogModel> logs)
        {
            var notFirst = false;

            _sb.Clear();
            _sb.AppendLine("insert into object_item_log(int_objectitem, int_status, time_due, time_interval, time_created, time_modified)");
            _sb.AppendLine("select v.int_objectitem, 0, v.time_due, v.time_interval, getdate(), getdate()");
            _sb.Append("from (values");

            foreach (var log in logs)
            {
                // The comma goes before every row but the first, so none follows the last row.
                if (notFirst)
                {
                    _sb.Append(",");
                }
                else
                {
                    notFirst = true;
                }

                _sb.AppendLine();
                _sb.Append($"    ({log.ObjectItemId}, cast('{log.DueDate:yyyy-MM-dd}' as date), cast('{log.IntervalDate:yyyy-MM-dd}' as date))");
            }

            _sb.AppendLine();
            _sb.AppendLine(") v(int_objectitem, time_due, time_interval)");
            _sb.Append("where not exists (select 1 from object_item_log l where l.int_objectitem = v.int_objectitem and l.time_interval = v.time_interval)");

            return _sb.ToString();
        }

        // supervisor_client_controlpoint: 「忘れ」を追跡する起点（生成開始日）。未設定/不正な値は従来通り全期間を対象にする。
        private async Task<DateTime?> GetControlPointStartDate()
        {
            const string cmdText = @"select str_value from meta_setting where str_property = 'controlpoint_start_date'";

            string value;
            using (SqlCommand command = Command(cmdText))
            {
                // ExecuteScalar gives null when no row matches, and the as cast gives null for a
                // non-string value; both return null below.
                value = await command.ExecuteScalarAsync().ConfigureAwait(false) as string;
            }

            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            // Parsing uses the current culture, and Date drops any time of day.
            if (DateTime.TryParse(value, out var date))
            {
                return date.Date;
            }

            _log.Warning($"meta_setting 'controlpoint_start_date' has an invalid date: '{value}', ignored.");

            return null;
        }

        // objectitem.str_recurrence (本体スキーマの改訂が当たっていない DB では存在しない)。
        private async Task<bool> HasRecurrenceColumn()
        {
            const string cmdText = @"select col_length('objectitem', 'str_recurrence')";

            using (SqlCommand command = Command(cmdText))
            {
                // col_length returns a smallint when the column exists and NULL otherwise; NULL
                // comes back as DBNull, which is not short, so the result is false.
                return await command.ExecuteScalarAsync().ConfigureAwait(false) is short;
            }
        }

        // どこまで進んだかを示すために、総件数を先に数える（バッチ数の算定にも使う）。
        private async Task<int> GetTotalCount()
        {
            var cmdText = string.Format(SELECT_COUNT_SQL, _scheduleSql);

            using (SqlCommand command = Command(cmdText))
            {
                // count(*) is an int in SQL Server, so the cast holds.
                return (int)await command.ExecuteScalarAsync().ConfigureAwait(false);
            }
        }

        // 前のバッチで最後に処理した Id より大きい、ID順のバッチを引く。
        private async Task<List<int>> GetBatch(int? lastId)
        {
            // {0} is the page size, {1} the id filter, empty for the first page, and {2} the
            // schedule filter; lastId 1200 adds "and i.Id > 1200".
            var cmdText = string.Format(
                SELECT_PAGE_SQL,
                BATCH_SIZE,
                lastId.HasValue ? $"and i.Id > {lastId}" : "",
                _scheduleSql);

            using (SqlCommand command = Command(cmdText))
            using (SqlDataReader reader = await command.ExecuteReaderAsync().ConfigureAwait(false))
            {
                return await reader.Select(r => r.GetInt32(0)).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Every command shares the one open connection and the one-hour timeout.
        /// </summary>
        private SqlCommand Command(string sql)
        {
            return new SqlCommand(sql, _sqlConnection) { CommandTimeout = TIMEOUT_IN_SECONDS };
        }
    }
}
