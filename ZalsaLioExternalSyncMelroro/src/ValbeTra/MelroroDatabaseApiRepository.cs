/*
 * Reads workorders and comments from a Melroro SQL Server database, and writes status changes,
 * comments and time reports back to it through plain ADO.NET. Each of the five database methods
 * opens its own SqlConnection from the connection string built in the constructor, runs one
 * command through the SqlConnectionExtensions helpers and closes the connection, so calls share
 * nothing but that string. The two read methods combine fixed SQL with extra WHERE text from
 * TransformDynamicQueries and load every row into a list before closing. Comments written here
 * carry a marker that the comment read filters out.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class MelroroDatabaseApiRepository : IValbeTraRepository
    {
        /// <summary>
        /// Built once in the constructor and reused for every connection the database methods open.
        /// </summary>
        private readonly string _connectionString;

        public MelroroDatabaseApiRepository(string api, string username, string password)
        {
            // The api value is taken as the leading part of a SQL Server connection string, and
            // the credentials are appended: api "Server=s;Database=d" with user u and password p
            // gives "Server=s;Database=d;User Id=u;Password=p;".
            _connectionString = api + ";User Id=" + username + ";Password=" + password + ";";
        }

        public IEnumerable<WorkorderDtoResult> GetNewWorkorders(INewWorkordersDto dto)
        {
            // The DTO's dynamic queries are turned into extra SQL conditions that extend the fixed
            // WHERE clause below.
            var transformDynamicQueries = new TransformDynamicQueries(dto.Queries);
            using (var conn = new SqlConnection(_connectionString))
            {
                conn.Open();

                var sql = new StringBuilder();
                // Workorders come from workorderview, left-joined to project on the three-part
                // project key so that a workorder without a project is still returned; only rows
                // modified after @FetchFrom and created after @SyncCreated pass.
                sql.Append(@"select  workorder.id, 
                                workorder.time_start, 
                                workorder.str_time, 
                                workorder.str_ordermarking, 
                                workorder.str_contactphone, 
                                workorder.str_contactperson, 
                                workorder.str_contactemail, 
                                workorder.str_workingsite, 
                                workorder.str_description,
                                workorder.str_project,
                                workorder.str_customtext1,
                                workorder.int_status,
						        workorder.str_city,
						        workorder.str_postcode,
                                project.str_customtext1 as str_customtext1_project,
                                project.id as project_id
                        from workorderview as workorder
                        left join project on project.int_project0 = workorder.int_project0 AND
                                             project.int_project1 = workorder.int_project1 AND
                                             project.int_project2 = workorder.int_project2
                                where workorder.time_modified > @FetchFrom AND
                                      workorder.time_created > @SyncCreated");

                // The generated condition text is appended directly after the last fixed
                // condition, with nothing inserted between them.
                sql.Append(transformDynamicQueries.ToSqlWhere());

                // A DateTime parameter is sent as SqlDbType.DateTime, whose range starts in 1753,
                // so DateTime.MinValue, meaning an unset cut-off, is replaced by the fixed floor
                // value written here before it reaches SQL.
                var result = conn.ExecuteReader(sql.ToString(),
                    new SqlParameter("@FetchFrom", dto.FetchFrom == DateTime.MinValue ? new DateTime(2000, 1, 1) : dto.FetchFrom),
                    new SqlParameter("@SyncCreated", dto.SyncCreated == DateTime.MinValue ? new DateTime(2000, 1, 1) : dto.SyncCreated),
                    new SqlParameter("@ExternalSystem", dto.ExternalSystem));

                var list = new List<WorkorderDtoResult>();
                // All rows are copied into the list while the connection is open, so the returned
                // sequence does not depend on the reader after Close.
                while (result.Read())
                {
                    list.Add(new WorkorderDtoResult()
                    {
                        Id = result.GetFieldValue<int>("id"),
                        Start = result.GetFieldValue<DateTime?>("time_start"),
                        Time = result.GetFieldValue<string>("str_time"),
                        OrderMarking = result.GetFieldValue<string>("str_ordermarking"),
                        ContactPerson = result.GetFieldValue<string>("str_contactperson"),
                        ContactPhone = result.GetFieldValue<string>("str_contactphone"),
                        ContactEmail = result.GetFieldValue<string>("str_contactemail"),
                        Workingsite = result.GetFieldValue<string>("str_workingsite"),
                        Description = result.GetFieldValue<string>("str_description"),
                        ProjectNumber = result.GetFieldValue<string>("str_project"),
                        CustomText1 = result.GetFieldValue<string>("str_customtext1"),
                        Status = result.GetFieldValue<int?>("int_status"),
                        City = result.GetFieldValue<string>("str_city"),
                        Postcode = result.GetFieldValue<string>("str_postcode"),
                        Project = new ProjectDtoResult
                        {
                            Id = result.GetFieldValue<int>("project_id"),
                            CustomText1 = result.GetFieldValue<string>("str_customtext1_project"),
                        }
                    });
                }

                conn.Close();
                return list;
            }
        }

        public IEnumerable<WorkorderCommentsDtoResult> GetNewWorkorderComments(INewWorkorderCommentsDto dto)
        {
            var transformDynamicQueries = new TransformDynamicQueries(dto.Queries);

            using (var conn = new SqlConnection(_connectionString))
            {
                conn.Open();

                var sql = new StringBuilder();
                // Only type 8 comments on workorders with a matching project row are read.
                // int_system <> 1 skips comments written by AddWorkorderComment, which stores
                // int_system 1, so this sync does not read back its own comments. The salesman
                // left join keeps comments that have no author.
                sql.Append(@"select workorder.id, comment.[str_comment], salesman.str_name 
                          from comment
                          inner join workorder on workorder.id = comment.int_reference
                          inner join project on project.int_project0 = workorder.int_project0 AND
                                                project.int_project1 = workorder.int_project1 AND
                                                project.int_project2 = workorder.int_project2
						  left join salesman on salesman.id = comment.int_salesman
                         where comment.int_type = 8 AND
							   comment.int_system <> 1 AND
                               comment.time_date > @FetchFrom");

                sql.Append(transformDynamicQueries.ToSqlWhere());

                // An unset FetchFrom is replaced by the same floor value as in GetNewWorkorders.
                var result = conn.ExecuteReader(sql.ToString(),
                    new SqlParameter("@FetchFrom", dto.FetchFrom == DateTime.MinValue ? new DateTime(2000, 1, 1) : dto.FetchFrom));

                var list = new List<WorkorderCommentsDtoResult>();
                while (result.Read())
                {
                    list.Add(new WorkorderCommentsDtoResult()
                    {
                        Id = result.GetFieldValue<int>("id"),
                        Comment = result.GetFieldValue<string>("str_comment"),
                        CommentBy = result.GetFieldValue<string>("str_name")
                    });
                }
                conn.Close();

                return list;
            }
        }

        public void UpdateWorkorderStatus(IUpdateWorkorderStatusDto dto)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                conn.Open();

                // A column name cannot be a SQL parameter, so the status's enum integer is written
                // into the text: a status whose integer is 2 also sets time_status2 to the server
                // time, while @Status carries the same integer into int_status.
                var sql = $@"UPDATE [dbo].[workorder]
                           SET [int_status] = @Status,
                               time_modified = GetDate(),
                               time_status{(int) dto.Status} = GetDate()
                         WHERE Id = @Id";

                // SQL Server resolves the column names of an existing table when it compiles the
                // whole batch, so naming a missing column directly would fail even behind the IF;
                // sp_executesql avoids that. The inner statement copies time_status0 into
                // time_first_ongoing only while that column is still NULL, which keeps the first
                // value on later updates. The batch's @Id is forwarded as the inner @Id.
                if (dto.Status == Core.Types.Enums.WorkorderStatus.Ongoing)
                {
                    // Older versions of the database may not have the column - guard the update.
                    sql += @"
                         IF COL_LENGTH('dbo.workorder', 'time_first_ongoing') IS NOT NULL
                             EXEC sp_executesql N'UPDATE [dbo].[workorder] SET time_first_ongoing = time_status0 WHERE Id = @Id AND time_first_ongoing IS NULL', N'@Id int', @Id";
                }

                conn.ExecuteNonQuery(sql,
                    new SqlParameter("@Status", (int)dto.Status),
                    new SqlParameter("@Id", dto.Id));

                conn.Close();
            }
        }

        public void AddWorkorderComment(IAddWorkorderCommentDto dto)
        {
            using (var conn = new SqlConnection(_connectionString))
            {
                conn.Open();

                // Type 8 is the comment type that GetNewWorkorderComments reads, and the constant
                // int_system 1 marks the row as written here, so that read leaves it out.
                string sql = @"INSERT INTO [dbo].[comment]
                                   ([int_salesman]
                                   ,[int_reference]
                                   ,[int_type]
                                   ,[time_date]
                                   ,[str_comment]
                                   ,[int_system])
                             VALUES
                                   (@Salesman
                                   ,@Reference
                                   ,@Type
                                   ,@Date
                                   ,@Comment
                                   ,1)";

                // A missing salesman is stored as DBNull, and the comment time is this process's
                // local clock rather than the server's GetDate().
                conn.ExecuteNonQuery(sql,
                    new SqlParameter("@Salesman", dto.SalesmanId ?? (object) DBNull.Value),
                    new SqlParameter("@Reference", dto.WorkorderId),
                    new SqlParameter("@Type", 8),
                    new SqlParameter("@Comment", dto.Comment),
                    new SqlParameter("@Date", DateTime.Now));

                conn.Close();
            }
        }

        public void AddTimeReport(IAddTimeReportDto dto)
        {
            // The check runs before any connection opens, so a missing salesman fails at once; for
            // AddTimeReportDto this means config Parameter5 must yield a value.
            if (dto.SalesmanId == null)
                throw new NullReferenceException("dto.SalesmanId can't be null");

            using (var conn = new SqlConnection(_connectionString))
            {
                conn.Open();

                // Every inserted time report gets int_status 1, and server-side creation and
                // modification times from GetDate().
                string sql = @"INSERT INTO [dbo].[timereport]
                               ([int_workorder]
                               ,[int_salesman]
                               ,[str_description]
                               ,[time_date]
                               ,[int_status]
                               ,[time_created]
                               ,[time_modified])
                         VALUES
                               (@workorderId
                               ,@SalesmanId
                               ,@Description
                               ,@Date
                               ,@Status
                               ,GetDate()
                               ,GetDate());";

                conn.ExecuteNonQuery(sql,
                    new SqlParameter("@workorderId", dto.WorkorderId),
                    new SqlParameter("@SalesmanId", dto.SalesmanId ?? (object) DBNull.Value),
                    new SqlParameter("@Description", dto.Description),
                    new SqlParameter("@Status", 1),
                    new SqlParameter("@Date", dto.Date));

                conn.Close();
            }
        }

        public void UploadFile(int workorderId, string path, byte[] bytes)
        {
            throw new NotImplementedException();
        }

        public IEnumerable<FileInfoResponse> GetNewWorkorderFiles(DateTime fetchFrom)
        {
            throw new NotImplementedException();
        }

        public byte[] DownloadFile(int workorderId, string path)
        {
            throw new NotImplementedException();
        }

        public FolderResponse GetWorkorderFiles(int workorderId)
        {
            throw new NotImplementedException();
        }
    }
}
