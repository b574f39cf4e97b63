/*
 * Runs the retention purge against SQL Server. It reads the chatbot_retention_days setting, and
 * each DeleteBatch call removes up to one batch of old discussions with their children. Each
 * method opens its own connection from the system options and disposes it on return, so calls
 * share no state.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

public class ChatbotPurgeRepository : IChatbotPurgeRepository
{
    private const int TIMEOUT_IN_SECONDS = 600;

    /// <summary>
    /// The int_status value both repositories' delete queries treat as an executing action.
    /// </summary>
    public const int ActionStatusExecuting = 1;

    private const string DELETE_SQL = @"
set nocount on;
set xact_abort on;

declare @ids table (id int primary key);

insert into @ids (id)
select  top (@batch) d.id
from    chatbot_discussion d
where   d.time_modified < @today
        and (   (d.time_deleted is null and @unusedBefore is not null and d.time_modified < @unusedBefore)
             or d.time_deleted < @deletedBefore)
        and not exists (
            select  1
            from    chatbot_action a
            where   a.int_discussion = d.id
                    and a.int_status = @executing
                    and isnull(a.time_progress, a.time_confirmed) >= @progressSince)
order by d.id;
" + ChatDiscussionDelete.DeleteSql;

    private readonly ZalsaLio.Core.SharedKernel.Configuration.ISystemOptions _systemOptions;

    public ChatbotPurgeRepository(
        ZalsaLio.Core.SharedKernel.Configuration.ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    /// <summary>
    /// Returns the raw text of the lowest-id matching row, or null when there is no row or the
    /// value is not a string; parsing happens in the step.
    /// </summary>
    public async Task<string> GetRetentionValue()
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(
            "select top 1 str_value from meta_setting where str_property = 'chatbot_retention_days' order by id",
            connection)
        {
            CommandTimeout = TIMEOUT_IN_SECONDS,
        };
        await connection.OpenAsync().ConfigureAwait(false);

        return await command.ExecuteScalarAsync().ConfigureAwait(false) as string;
    }

    public async Task<ChatbotPurgeCounts> DeleteBatch(ChatbotPurgeCutOffs cutOffs, int batchSize)
    {
        using var connection = new SqlConnection(_systemOptions.DatabaseConnectionString);
        using var command = new SqlCommand(DELETE_SQL, connection)
        {
            CommandTimeout = TIMEOUT_IN_SECONDS,
        };
        command.Parameters.Add("@batch", SqlDbType.Int).Value = batchSize;
        // DBNull lets the SQL's "@unusedBefore is not null" test switch the unused branch off.
        command.Parameters.Add("@unusedBefore", SqlDbType.DateTime).Value =
            (object)cutOffs.UnusedBefore ?? DBNull.Value;
        command.Parameters.Add("@deletedBefore", SqlDbType.DateTime).Value = cutOffs.DeletedBefore;
        command.Parameters.Add("@today", SqlDbType.DateTime).Value = cutOffs.Today;
        command.Parameters.Add("@progressSince", SqlDbType.DateTime).Value = cutOffs.ProgressSince;
        command.Parameters.Add("@executing", SqlDbType.Int).Value = ActionStatusExecuting;
        await connection.OpenAsync().ConfigureAwait(false);

        return await ChatDiscussionDelete.ExecuteAsync(command).ConfigureAwait(false);
    }
}
