/*
 * Deletes the chat data of users who no longer count. These are discussions and mcp_external_call
 * rows whose salesman row is missing, flagged deleted, or past the inactivity cut-off.
 * USER_RULE_SQL states that rule once for the count and the MCP delete; the discussion delete
 * repeats the same text inline, so both copies must change together. GetGracePeriodValue makes
 * sure the setting exists and returns it. The other queries bind @inactiveBefore through
 * AddInactiveBefore, and each opens its own connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotUserPurge;

public class ChatbotUserPurgeRepository : IChatbotUserPurgeRepository
{
    private const int TIMEOUT_IN_SECONDS = 600;

    /// <summary>
    /// Key of the meta_setting row, also shown in the step's log lines.
    /// </summary>
    public const string Property = "chatbot_inactive_user_days";
    public const string Description = "Days from quit (Slutat) or the login end date to the delete of the user's chat data.";

    /// <summary>The earlier description text, replaced by Description where a database still holds it.</summary>
    public const string OldDescription = "Days from the change of a user to inactive or quit to the delete of the user's chat data.";

    // A malformed time_validuntil must not stop the run.
    private const string VALID_UNTIL_SQL = @"case when ltrim(rtrim(s.time_validuntil)) like '[0-9][0-9][0-9][0-9]-[0-9][0-9]-[0-9][0-9]'
                      then try_convert(date, ltrim(rtrim(s.time_validuntil)), 23) end";

    private const string USER_RULE_SQL = @"(
            s.id is null
            or isnull(s.int_deleted, 0) <> 0
            or (    @inactiveBefore is not null
                and (   (    s.int_status = 2
                         and isnull(s.time_modified, s.time_created) < @inactiveBefore
                         and (" + VALID_UNTIL_SQL + @" is null or " + VALID_UNTIL_SQL + @" < @inactiveBefore))
                     or (    isnull(s.int_status, 0) <> 2
                         and " + VALID_UNTIL_SQL + @" < @inactiveBefore))))";

    // The check and the insert in one transaction, so two concurrent runs can't both
    // insert the setting. holdlock keeps the range, so the second run doesn't insert either.
    private const string GRACE_PERIOD_SQL = @"
set xact_abort on;

begin transaction;

if not exists (select 1 from meta_setting with (updlock, holdlock) where str_property = @property)
    insert into meta_setting (str_property, str_value, time_created, time_modified, int_fieldtype, str_description)
    values (@property, @value, getdate(), getdate(), '0', @description);

update  meta_setting
set     str_description = @description
where   str_property = @property
        and str_description = @oldDescription;

commit transaction;

select top 1 str_value from meta_setting where str_property = @property order by id;";

    /// <summary>
    /// The union merges the salesman ids of both tables without duplicates, so each user counts
    /// once. The first sum counts missing or deleted users, and the second counts the others that
    /// pass the rule. isnull turns the sums into 0 when nothing matches.
    /// </summary>
    private const string COUNT_USERS_SQL = @"
select  isnull(sum(case when s.id is null or isnull(s.int_deleted, 0) <> 0 then 1 else 0 end), 0),
        isnull(sum(case when s.id is null or isnull(s.int_deleted, 0) <> 0 then 0 else 1 end), 0)
from    (   select int_salesman as id from chatbot_discussion
            union
            select int_salesman from mcp_external_call) u
        left join salesman s on s.id = u.id
where   " + USER_RULE_SQL + ";";

    private const string DELETE_DISCUSSIONS_SQL = @"
set nocount on;
set xact_abort on;

declare @ids table (id int primary key);

insert into @ids (id)
select  top (@batch) d.id
from    chatbot_discussion d
        left join salesman s on s.id = d.int_salesman
where   (
            s.id is null
            or isnull(s.int_deleted, 0) <> 0
            or (    @inactiveBefore is not null
                and (   (    s.int_status = 2
                         and isnull(s.time_modified, s.time_created) < @inactiveBefore
                         and (" + VALID_UNTIL_SQL + @" is null or " + VALID_UNTIL_SQL + @" < @inactiveBefore))
                     or (    isnull(s.int_status, 0) <> 2
                         and " + VALID_UNTIL_SQL + @" < @inactiveBefore))))
        and not exists (
            select  1
            from    chatbot_action a
            where   a.int_discussion = d.id
                    and a.int_status = @executing
                    and isnull(a.time_progress, a.time_confirmed) >= @progressSince)
order by d.id;
" + ChatDiscussionDelete.DeleteSql;

    private const string DELETE_MCP_CALLS_SQL = @"
delete  top (@batch) c
from    mcp_external_call c
        left join salesman s on s.id = c.int_salesman
where   " + USER_RULE_SQL + @";

select @@rowcount;";

    private readonly ZalsaLio.Core.SharedKernel.Configuration.ISystemOptions _systemOptions;

    public ChatbotUserPurgeRepository(
        ZalsaLio.Core.SharedKernel.Configuration.ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    /// <summary>
    /// Inserts the setting with the default value only when no row has the property, so a value
    /// already set is not overwritten. It replaces the description only where it still holds
    /// OldDescription. The select runs after the commit and returns the lowest-id row's value.
    /// </summary>
    public async Task<string> GetGracePeriodValue()
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(GRACE_PERIOD_SQL, connection)
        {
            CommandTimeout = TIMEOUT_IN_SECONDS,
        };
        command.Parameters.Add("@property", SqlDbType.VarChar, 100).Value = Property;
        // The default goes into a varchar column as text, for example "30".
        command.Parameters.Add("@value", SqlDbType.VarChar, 100).Value =
            ChatbotUserPurgeStep.DefaultGracePeriodDays.ToString();
        command.Parameters.Add("@description", SqlDbType.NVarChar, 100).Value = Description;
        command.Parameters.Add("@oldDescription", SqlDbType.NVarChar, 100).Value = OldDescription;
        await connection.OpenAsync().ConfigureAwait(false);

        return await command.ExecuteScalarAsync().ConfigureAwait(false) as string;
    }

    public async Task<ChatbotUserCounts> CountUsers(ChatbotUserPurgeCutOffs cutOffs)
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(COUNT_USERS_SQL, connection) { CommandTimeout = TIMEOUT_IN_SECONDS };
        AddInactiveBefore(command, cutOffs);
        await connection.OpenAsync().ConfigureAwait(false);

        using var reader = await command.ExecuteReaderAsync().ConfigureAwait(false);
        if (!await reader.ReadAsync().ConfigureAwait(false))
        {
            throw new InvalidOperationException("The count of the users returned no row.");
        }

        return new ChatbotUserCounts { Removed = reader.GetInt32(0), Inactive = reader.GetInt32(1) };
    }

    /// <summary>
    /// Binds the same executing status and progress window that ChatbotPurgeRepository uses, so
    /// both purges spare the same active discussions.
    /// </summary>
    public async Task<ChatbotPurgeCounts> DeleteDiscussionBatch(
        ChatbotUserPurgeCutOffs cutOffs,
        int batchSize)
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(DELETE_DISCUSSIONS_SQL, connection)
        {
            CommandTimeout = TIMEOUT_IN_SECONDS,
        };
        command.Parameters.Add("@batch", SqlDbType.Int).Value = batchSize;
        command.Parameters.Add("@progressSince", SqlDbType.DateTime).Value = cutOffs.ProgressSince;
        command.Parameters.Add("@executing", SqlDbType.Int).Value = ChatbotPurgeRepository.ActionStatusExecuting;
        AddInactiveBefore(command, cutOffs);
        await connection.OpenAsync().ConfigureAwait(false);

        return await ChatDiscussionDelete.ExecuteAsync(command).ConfigureAwait(false);
    }

    public async Task<int> DeleteMcpCallBatch(ChatbotUserPurgeCutOffs cutOffs, int batchSize)
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(DELETE_MCP_CALLS_SQL, connection)
        {
            CommandTimeout = TIMEOUT_IN_SECONDS,
        };
        command.Parameters.Add("@batch", SqlDbType.Int).Value = batchSize;
        AddInactiveBefore(command, cutOffs);
        await connection.OpenAsync().ConfigureAwait(false);

        return Convert.ToInt32(await command.ExecuteScalarAsync().ConfigureAwait(false));
    }

    private static void AddInactiveBefore(SqlCommand command, ChatbotUserPurgeCutOffs cutOffs)
    {
        command.Parameters.Add("@inactiveBefore", SqlDbType.DateTime).Value =
            (object)cutOffs.InactiveBefore ?? DBNull.Value;
    }
}
