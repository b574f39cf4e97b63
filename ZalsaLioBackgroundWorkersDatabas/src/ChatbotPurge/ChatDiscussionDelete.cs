/*
 * Holds the shared SQL that deletes a batch of chat discussions with their dependent rows, and
 * reads back how many rows went. A caller's script declares and fills the @ids table and appends
 * DeleteSql. ExecuteAsync then runs that prepared command and maps the single count row to
 * ChatbotPurgeCounts.
 */
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.ChatbotPurge;

public static class ChatDiscussionDelete
{
    public const string Header = @"
set nocount on;
set xact_abort on;

declare @ids table (id int primary key);
";

    public const string DeleteSql = @"
declare @actionRows int = 0, @actions int, @feedback int, @messages int, @discussions int;

begin transaction;

delete  r
from    chatbot_action_workorder r
        join chatbot_action a on a.id = r.int_action
        join @ids i on i.id = a.int_discussion;
set @actionRows += @@rowcount;

delete  r
from    chatbot_action_scheme r
        join chatbot_action a on a.id = r.int_action
        join @ids i on i.id = a.int_discussion;
set @actionRows += @@rowcount;

delete  r
from    chatbot_action_manager r
        join chatbot_action a on a.id = r.int_action
        join @ids i on i.id = a.int_discussion;
set @actionRows += @@rowcount;

delete  a
from    chatbot_action a
        join @ids i on i.id = a.int_discussion;
set @actions = @@rowcount;

delete  f
from    chatbot_message_feedback f
        join chatbot_message m on m.id = f.int_message
        join @ids i on i.id = m.int_discussion;
set @feedback = @@rowcount;

delete  m
from    chatbot_message m
        join @ids i on i.id = m.int_discussion;
set @messages = @@rowcount;

delete  d
from    chatbot_discussion d
        join @ids i on i.id = d.id;
set @discussions = @@rowcount;

commit transaction;

select @discussions, @messages, @feedback, @actions, @actionRows;";

    /// <summary>
    /// Reads only the first row, and indices 0 to 4 must match the select in DeleteSql. The caller
    /// creates and opens the command and connection; only the reader is disposed here.
    /// </summary>
    public static async Task<ChatbotPurgeCounts> ExecuteAsync(SqlCommand command)
    {
        using var reader = await command.ExecuteReaderAsync().ConfigureAwait(false);
        if (!await reader.ReadAsync().ConfigureAwait(false))
        {
            throw new System.InvalidOperationException("The delete of the chat discussions returned no counts.");
        }

        return new ChatbotPurgeCounts
        {
            Discussions = reader.GetInt32(0),
            Messages = reader.GetInt32(1),
            Feedback = reader.GetInt32(2),
            Actions = reader.GetInt32(3),
            ActionRows = reader.GetInt32(4),
        };
    }
}
