/*
 * Reads and changes salesmen, their access groups and external sync configuration rows in SQL
 * Server. Each public method opens its own connection or Entity Framework context from the
 * configured connection string and disposes it before returning, so calls share no state beyond
 * the options object. Salesmen are matched by external system and external id. Group membership is
 * an access_link row whose property is named accessgroup_name, which GetGroups, RemoveGroupAccess
 * and AddGroupAccess all key on.
 */
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types;
using ZalsaLio.EntityFramework;
using System.Data.Entity;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository.Models;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Repository
{
    /// <summary>
    /// Handles operations regarding users.
    /// </summary>
    public class UsersRepository : IUsersRepository
    {
        /// <summary>
        /// Source of the connection string used by every method.
        /// </summary>
        private readonly ISystemOptions _systemOptions;

        public UsersRepository(ISystemOptions systemOptions) => _systemOptions = systemOptions;

        public async Task SetExternalSyncConfigParameterValue(int externalSyncConfigId, string parameterName, string value, CancellationToken cancellationToken)
        {
            using (var sqlConnection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (sqlConnection.State != ConnectionState.Open)
                {
                    await sqlConnection.OpenAsync(cancellationToken);
                }

                // A column name cannot be passed as a parameter, so it is bracket-quoted with each
                // ] doubled (name a]b becomes [a]]b]), while the new value goes in as @value.
                var command = new SqlCommand($"update [external_sync_config] set [{parameterName?.Replace("]", "]]")}] = @value where id = {externalSyncConfigId}", sqlConnection);
                // A null value is sent as DBNull, which writes SQL NULL; a plain null would leave
                // the parameter unsupplied.
                command.Parameters.AddWithValue("@value", (object)value ?? System.DBNull.Value);
                await command.ExecuteNonQueryAsync(cancellationToken);
            }
        }

        /// <summary>
        /// Soft-deletes the company's salesman matched by external id and system by setting
        /// int_deleted to 1 instead of removing the row. It logs the outcome and returns without
        /// writing when no salesman matches or the salesman is already deleted.
        /// </summary>
        public async Task DeleteUserByExternalData(MessageLogger logger, int companyId, string externalId, string externalSystem, CancellationToken cancellationToken)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var user = await db.salesman.Where(x => x.int_company == companyId && x.str_external_id == externalId && x.str_external_system == externalSystem).FirstOrDefaultAsync(cancellationToken);

                if (user == null)
                {
                    logger.Add("Salesman not found.");
                    return;
                }

                // Stops here so that a repeated delete does not save again; only the value 1
                // counts as deleted.
                if (user.int_deleted == 1)
                {
                    logger.Add($"Salesman ID = {user.id} is already deleted.");
                    return;
                }

                user.int_deleted = 1;
                logger.Add($"Salesman ID = {user.id} deleted.");
                // Marks the whole entity as modified so that SaveChanges writes it back.
                db.Entry(user).State = System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Looks up by external system and id only, with no company or deletion filter, and returns
        /// the id of the first row found, or null when none matches.
        /// </summary>
        public async Task<int?> GetSalesmanIdByExternalData(string externalSystem, string externalId, CancellationToken ct)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Query con systema esterno, id esterno.
                var u = await db.salesman.Where(s => s.str_external_system == externalSystem)
                    .Where(s => s.str_external_id == externalId)
                    .FirstOrDefaultAsync(ct);

                if (u == null)
                {
                    return null;
                }

                return u.id;
            }
        }

        /// <summary>
        /// Method used to check if a salesman has a giving access name
        /// There is a sql view view_salesman_access that aggregate the permission for the salesman itself and from the groups that the salesman is included.
        /// Using this data return true or false depending if it is found or not.
        /// </summary>
        public async Task<bool> SalesmanHasAccess(int salesmanId, string accessName, CancellationToken ct)
        {
            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (connection.State != ConnectionState.Open)
                {
                    await connection.OpenAsync(ct);
                }

                // Besides matching the access name, the salesman must have int_status 0 and an
                // int_deleted that is NULL or not 1; top 1 is enough because only existence
                // matters.
                var sql = $@"
select      top 1 s.id
from        view_salesman_access        vsa
inner join  salesman                    s   on  s.id = vsa.int_salesman
where       vsa.str_access_name = @accessName
            and vsa.int_salesman = {salesmanId}
            and s.int_status = 0
            and (s.int_deleted is null or s.int_deleted <> 1)";

                var command = CreateCommand(connection, sql, new SqlParameter("@accessName", accessName ?? string.Empty));
                // ExecuteScalar yields null when no row matches, so a missing access gives false.
                var result = (int?)await command.ExecuteScalarAsync(ct);

                return result.HasValue;
            }
        }

        /// <summary>
        /// Method used to set the supervisor  of the salesman.
        /// </summary>
        public async Task SetSalesmanSupervisor(int salesmanId, int supervisorId, CancellationToken ct)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var user = await db.salesman.Where(x => x.id == salesmanId).FirstOrDefaultAsync(ct);

                // An unknown salesman id is ignored silently; the supervisor id is written as
                // given, without checking that it exists.
                if (user == null)
                {
                    return;
                }

                user.int_supervisor = supervisorId;
                db.Entry(user).State = System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Method used to get all the groups configured in Melroro with an external reference that are synced.
        /// For every group it also populates the users (no nested groups) that are assigned.
        /// </summary>
        public async Task<List<MelroroGroupModel>> GetGroups(int companyId, string externalSystem, CancellationToken cancellationToken)
        {
            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (connection.State != ConnectionState.Open)
                {
                    await connection.OpenAsync(cancellationToken);
                }

                // The two reads run one after the other on the same open connection, and each
                // reader is disposed before the next command starts.
                var groups = await GetGroups(connection, externalSystem, cancellationToken);
                var users = await GetGroupUsers(connection, companyId, externalSystem, cancellationToken);

                // Joins in memory: each group gets the user rows whose AccessGroupId equals its
                // Id. With rows (salesman 5, group 2) and (salesman 7, group 2), group 2 gets
                // users 5 and 7, and a group with no rows gets an empty list. Groups are filtered
                // by external system only, while users are also filtered by company.
                foreach (var group in groups)
                {
                    group.Users = users.Where(u => u.AccessGroupId == group.Id)
                        .Select(u => new MelroroGroupUserModel
                        {
                            Id = u.SalesmanId,
                            Name = u.SalesmanName,
                            ExternalId = u.SalesmanExternalId
                        }).ToList();
                }

                return groups;
            }
        }

        /// <summary>
        /// Returns only groups of the given external system that have a non-empty external
        /// reference; isnull excludes both NULL and empty values.
        /// </summary>
        private static async Task<List<MelroroGroupModel>> GetGroups(SqlConnection connection, string externalSystem, CancellationToken cancellationToken)
        {
            var sql = @"
select      g.id	                    Id,
            g.str_name                  Name,
            g.str_external_reference    ExternalReference
from        accessgroup         g
where       isnull(g.str_external_reference, '') <> ''
            and g.str_external_system = @externalSystem";

            var command = CreateCommand(connection, sql, new SqlParameter("@externalSystem", externalSystem ?? string.Empty));
            using (var reader = await command.ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                return await reader.Select(MelroroGroupModel.FromDbReader, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Returns one row per salesman-group membership, so a salesman in two groups appears
        /// twice. Only salesmen of the company and external system with a non-empty external id are
        /// included, and only links whose property is accessgroup_name count as membership.
        /// </summary>
        private static async Task<List<MelroroGroupUserModelTemp>> GetGroupUsers(SqlConnection connection, int companyId, string externalSystem, CancellationToken cancellationToken)
        {
            var sql = $@"
select      s.id                        SalesmanId,
            s.str_external_id           SalesmanExternalId,
            s.str_name                  SalesmanName,
            g.id                        AccessGroupId,
            g.str_external_reference    AccessGroupExternalReference
from        salesman                    s
inner join  access_link                 l   on  l.int_salesman = s.id
inner join  object_property             p   on  p.id = l.int_property
inner join  accessgroup                 g   on  g.id = l.int_resource
where       s.int_company = {companyId}
            and isnull(s.str_external_id, '') <> ''
            and s.str_external_system = @externalSystem
            and p.str_name = 'accessgroup_name'";

            var command = CreateCommand(connection, sql, new SqlParameter("@externalSystem", externalSystem ?? string.Empty));
            using (var reader = await command.ExecuteReaderAsync(cancellationToken).ConfigureAwait(false))
            {
                return await reader.Select(MelroroGroupUserModelTemp.FromDbReader, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Method used to remove the access group of a salesman.
        /// </summary>
        public async Task RemoveGroupAccess(int salesmanId, int accessGroupId, CancellationToken cancellationToken)
        {
            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (connection.State != ConnectionState.Open)
                {
                    await connection.OpenAsync(cancellationToken);
                }

                // Deletes every membership link between the salesman and the group; when none
                // exists, no row is affected and no error is raised. The joins limit the delete to
                // links whose property is accessgroup_name and whose resource is an existing
                // access group.
                var sql = $@"
delete      l
from        access_link                 l
inner join  object_property             p   on  p.id = l.int_property
inner join  accessgroup                 g   on  g.id = l.int_resource
where       l.int_salesman = {salesmanId}
            and l.int_resource = {accessGroupId}
            and p.str_name = 'accessgroup_name'";

                await connection.ExecuteNonQuery(sql, cancellationToken);
            }
        }

        /// <summary>
        /// Method used to add an access groups to a salesman.
        /// </summary>
        public async Task AddGroupAccess(int companyId, string salesmanExternalId, string externalSystem, int accessGroupId, CancellationToken cancellationToken)
        {
            using (var connection = new SqlConnection(_systemOptions.DatabaseConnectionString))
            {
                if (connection.State != ConnectionState.Open)
                {
                    await connection.OpenAsync(cancellationToken);
                }

                // Resolves the salesman from external id and system within the company; if several
                // rows match, top 1 takes whichever the database returns first.
                var sql = $@"
select      top 1 id
from        salesman
where       int_company = {companyId}
            and str_external_id = @salesmanExternalId
            and str_external_system = @externalSystem";

                var command = CreateCommand(
                    connection,
                    sql,
                    new SqlParameter("@salesmanExternalId", salesmanExternalId ?? string.Empty),
                    new SqlParameter("@externalSystem", externalSystem ?? string.Empty));
                var salesmanId = (int?)await command.ExecuteScalarAsync(cancellationToken);

                // A missing salesman is an error here, unlike the silent returns elsewhere in this
                // class.
                if (!salesmanId.HasValue)
                {
                    throw new System.InvalidOperationException($"Salesman with ExternalId '{salesmanExternalId}' was not found.");
                }

                // The property id is looked up by name inside the insert. The link is created
                // undeleted, with both security values set to 1 and the server's current time.
                // Nothing checks for an existing link, so calling this twice for the same pair
                // inserts two rows.
                sql = $@"
insert into access_link (
    int_salesman, int_property, int_resource, int_deleted, int_security_low, int_security_high, time_created
) values (
    {salesmanId}, (select id from object_property where str_name = 'accessgroup_name'), {accessGroupId}, 0, 1, 1, getdate()
)";

                await connection.ExecuteNonQuery(sql, cancellationToken);
            }
        }

        /// <summary>
        /// Builds a command bound to the connection with the given parameters; the caller runs it.
        /// </summary>
        private static SqlCommand CreateCommand(SqlConnection connection, string sql, params SqlParameter[] parameters)
        {
            var command = new SqlCommand(sql, connection);
            command.Parameters.AddRange(parameters);
            return command;
        }

        /// <summary>
        /// Holds one row of the membership query inside this class until GetGroups copies it into a
        /// MelroroGroupUserModel.
        /// </summary>
        private readonly struct MelroroGroupUserModelTemp
        {
            /// <summary>
            /// SalesmanExternalId is read with GetString, which the query's non-empty filter
            /// permits; both names may be NULL.
            /// </summary>
            public static MelroroGroupUserModelTemp FromDbReader(System.Data.Common.DbDataReader reader)
                => new MelroroGroupUserModelTemp(
                    reader.GetInt32("SalesmanId"),
                    reader.GetNullableString("SalesmanName"),
                    reader.GetString("SalesmanExternalId"),
                    reader.GetInt32("AccessGroupId"),
                    reader.GetNullableString("AccessGroupExternalReference"));

            public MelroroGroupUserModelTemp(int salesmanId, string salesmanName, string salesmanExternalId, int accessGroupId, string accessGroupExternalReference)
            {
                SalesmanId = salesmanId;
                SalesmanName = salesmanName;
                SalesmanExternalId = salesmanExternalId;
                AccessGroupId = accessGroupId;
                AccessGroupExternalReference = accessGroupExternalReference;
            }

            public int SalesmanId { get; }

            public string SalesmanName { get; }

            public string SalesmanExternalId { get; }

            public int AccessGroupId { get; }

            public string AccessGroupExternalReference { get; }
        }
    }
}
