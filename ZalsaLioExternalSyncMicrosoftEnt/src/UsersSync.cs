/*
 * Syncs Microsoft Entra users into salesmen for the configured company in three phases with a
 * fixed order. It first imports or deletes changed users, then sets supervisors from Entra
 * managers, then aligns group memberships. The later phases look salesmen up by their Entra id, so
 * they rely on the user phase having imported them first. User changes come from a delta query,
 * and its resume link is saved back into the sync config after each fetch. Each phase writes to a
 * shared MessageLogger and reports whether it changed anything.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api;
using ZalsaLio.ExternalSync.MicrosoftEntra.Imports;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository.Models;
using System.Threading;

namespace ZalsaLio.ExternalSync.MicrosoftEntra
{
    /// <summary>
    /// Import Salesmen from Microsoft Entra
    /// Docs:
    /// Get users: https://learn.microsoft.com/en-us/graph/api/user-list
    /// Micreosoft Entra API Explorer: https://developer.microsoft.com/en-us/graph/graph-explorer
    /// </summary>
    public class UsersSync(
        ILogger<UsersSync> logger,
        UsersSyncConfig config,
        IUsersRepository repository,
        IEntraApi entraApi,
        ISalesmanImportService salesmanImportService) : BaseExternalSync
    {
        /// <summary>
        /// External system name. Used to identify salesman import calls from Microsoft Entra.
        /// </summary>
        public const string ExternalSystem = "MicrosoftEntra";

        /// <summary>
        /// Blocks on each async phase in turn. A failure inside one user or group is caught and
        /// logged within its phase. Any other exception, including any thrown while syncing
        /// managers, skips the remaining phases and returns Error with the exception as JSON.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            try {

                var log = new MessageLogger("MicrosoftEntra.UsersSync");
                var anyChanges = false;

                using (var section = log.Section("SyncUsers"))
                {
                    // The |= keeps the result true once any phase has reported a change.
                    anyChanges |= SyncUsers(section).GetAwaiter().GetResult();
                }

                using (var section = log.Section("SyncManagers"))
                {
                    anyChanges |= SyncManagers(section, default).GetAwaiter().GetResult();
                }

                using (var section = log.Section("SyncGroups"))
                {
                    anyChanges |= SyncGroups(section, default).GetAwaiter().GetResult();
                }

                // The collected sections are formatted and logged as one information entry, and
                // only when all three phases finish.
                var message = log.Format();
                logger.LogInformation(@"{message}", message);

                return Completed(anyChanges); ;
            }
            catch (Exception ex)
            {
                var ex_json = ex.ToMelroroJsonSafe();
                logger.LogError(ex, "MicrosoftEntra.UsersSync: An error occured: {message}\n{json}", ex.Message, ex_json);
                return Error(ex_json);
            }
        }

        /// <summary>
        /// Get changes on Users
        /// </summary>
        private async Task<bool> SyncUsers(MessageLogger ml, CancellationToken ct = default)
        {
            // Becomes true only after a successful import. Deletions and failed users leave it
            // unchanged.
            var result = false;
            var users = await GetUsers(ml, ct).ConfigureAwait(false);
            foreach (var user in users)
            {
                using var mlUser = ml.Section($"User {user.Id}");
                try
                {
                    // A non-null Removed marks a user that the delta reports as deleted. The
                    // matching salesman is deleted by company, Entra id and external system
                    // instead of being imported.
                    if (user.Removed != null)
                    {
                        mlUser.Add("Deleting ...");
                        await repository.DeleteUserByExternalData(mlUser, config.CompanyId, user.Id, ExternalSystem, ct);
                        continue;
                    }

                    var model = new EntraUserMapping(user) { CompanyId = config.CompanyId };
                    var importResult = salesmanImportService.Import(model);
                    mlUser.Add($"Status: {importResult.ImportStatus}, ID: {importResult.Id}");

                    result = true;
                }
                catch (Exception ex)
                {
                    // Errors are recorded per user and the loop continues, so one bad user does
                    // not stop the others.
                    var ex_json = ex.ToMelroroJsonSafe();
                    mlUser.Add("ERROR: " + ex_json);
                    logger.LogError(ex, "MicrosoftEntra.UsersSync: ERROR! User {userId}\n{json}", user.Id, ex_json);
                }
            }
           
            return result;
        }

        private async Task<List<UserModel>> GetUsers(MessageLogger ml, CancellationToken ct)
        {
            using var section = ml.Section("API GetUsers");
            
            // A full delta query runs when a resync is requested or no link was saved. Otherwise
            // the saved link fetches only what changed since the last run.
            if (config.Resync || config.UsersNextLink == null)
            {
                section.Add("Resync!");
                var allUsers = await entraApi.GetUsersDelta(ct).ConfigureAwait(false);
                section.Add($"Count: {allUsers.Value.Count}");

                // A NextLink, when present, is saved in preference to the DeltaLink, so the next
                // run resumes at the following page rather than starting over.
                await repository.SetExternalSyncConfigParameterValue(
                    config.ExternalSyncConfigId,
                    UsersSyncConfig.USERS_NEXT_LINK_PARAMETER_NAME,
                    allUsers.NextLink ?? allUsers.DeltaLink,
                    ct).ConfigureAwait(false);

                return allUsers.Value;
            }
            
            section.Add("Delta!");
            // The null-forgiving operator holds because the branch above returns whenever
            // UsersNextLink is null.
            var usersDelta = await entraApi.GetUsersNextLink(config.UsersNextLink!, ct).ConfigureAwait(false);
            section.Add($"Count: {usersDelta.Value.Count}");

            // Only the DeltaLink is saved here, and it overwrites the link that was just used.
            await repository.SetExternalSyncConfigParameterValue(
                    config.ExternalSyncConfigId,
                    UsersSyncConfig.USERS_NEXT_LINK_PARAMETER_NAME,
                    usersDelta.DeltaLink,
                    ct).ConfigureAwait(false);

            return usersDelta.Value;
        }

        /// <summary>
        /// Update users managers
        /// </summary>
        private async Task<bool> SyncManagers(MessageLogger ml, CancellationToken ct)
        {
            // Returns true if at least one supervisor was set. Rows have no error handling of
            // their own, so an exception here ends the whole run in Run's catch.
            var changes = false;
            var usersManagers = await entraApi.GetUsersManagers(ct);
            foreach (var row in usersManagers)
            {
                using var section = ml.Section($"User {row.UserId}");
                {

                    // Users without a manager are skipped, and this loop does not clear a
                    // supervisor they already have.
                    if (row.ManagerId == null)
                    {
                        section.Add("No manager. Skipping ...");
                        continue;
                    }

                    // The user and the manager are each looked up as salesmen by Entra id and
                    // external system, with no company passed to this call. If either is not
                    // found, the row is skipped.
                    var userId = await repository.GetSalesmanIdByExternalData(
                        ExternalSystem,
                        row.UserId, 
                        ct);
                    if (userId == null)
                    {
                        section.Add("ERROR: User " + row.UserId + " not found. Skipping ...");
                        continue;
                    }

                    var managerId = await repository.GetSalesmanIdByExternalData(
                        ExternalSystem,
                        row.ManagerId,
                        ct);
                    if (managerId == null)
                    {
                        section.Add("ERROR: Manager " + row.ManagerId + " not found. Skipping ...");
                        continue;
                    }

                    // The manager is assigned only if that salesman already has salesmansupervisor
                    // access. Nothing in this sync grants that access.
                    var hasSupervisorAccess = await repository.SalesmanHasAccess(
                        managerId.Value,
                        "salesmansupervisor",
                        ct
                        );
                    if (!hasSupervisorAccess)
                    {
                        section.Add("ERROR: Manager " + row.ManagerId + " does not have supervisor. Skipping ...");
                        continue;
                    }

                    section.Add("Setting manager " + row.ManagerId);
                    await repository.SetSalesmanSupervisor(userId.Value, managerId.Value, ct);

                    changes = true;
                }
            }

            return changes;
        }

        /// <summary>
        /// Update groups on Melroro and ensure the users therein are up-to-date
        /// </summary>
        private async Task<bool> SyncGroups(MessageLogger ml, CancellationToken ct)
        {
            // Returns true if any membership was added or removed. Only groups already stored for
            // this company and external system are synced, and Entra groups without such a record
            // are not touched.
            var result = false;
            
            var melroroGroups = await GetMelroroGroups(ml, ct);
            foreach (var group in melroroGroups)
            {
                using var mlGroup = ml.Section($"Group {group.ExternalReference}");
                mlGroup.Add($"Group ID:    {group.Id}");
                mlGroup.Add("Group Name:  " + group.Name);
                try
                {
                    // The group's ExternalReference is passed as the Entra group id.
                    var memberIds = await GetEntraGroupMembers(mlGroup, group.ExternalReference, ct);
                    // remove from groups
                    var removeUsers = group.Users.Where(u => !memberIds.Contains(u.ExternalId)).ToList();
                    // The removal and addition lists form a set difference by Entra id. With local
                    // users a and b and Entra members b and c, a is removed, c is added, and b is
                    // left as it is.
                    foreach (var user in removeUsers)
                    {
                        await repository.RemoveGroupAccess(user.Id, group.Id, ct);
                        mlGroup.Add($"Removed User: Id: {user.Id}, Name: {user.Name}, ExternalId: {user.ExternalId}");
                        result = true;
                    }
                    // add to groups
                    var addUsers = memberIds.Where(m => !group.Users.Any(u => u.ExternalId == m)).ToList();
                    foreach (var externalId in addUsers)
                    {
                        // New members are passed by Entra id together with company and external
                        // system rather than by salesman id, because memberIds holds only Entra
                        // ids.
                        await repository.AddGroupAccess(config.CompanyId, externalId, ExternalSystem, group.Id, ct);
                        mlGroup.Add($"Added User: ExternalId: {externalId}");
                        result = true;
                    }
                }
                catch (Exception ex)
                {
                    // A failure in one group is logged, and the loop moves on to the next group.
                    var ex_json = ex.ToMelroroJsonSafe();
                    mlGroup.Add("ERROR: " + ex_json);
                    logger.LogError(ex, "MicrosoftEntra.UsersSync: ERROR! Group {groupId}\n{json}", group.ExternalReference, ex_json);
                }
            }

            return result;
        }

        private async Task<List<MelroroGroupModel>> GetMelroroGroups(MessageLogger ml, CancellationToken ct)
        {
            using var section = ml.Section($"GetMelroroGroups");

            var list = await repository.GetGroups(config.CompanyId, ExternalSystem, ct);
            section.Add($"Count: {list.Count}");
            return list;
        }

        private async Task<List<string>> GetEntraGroupMembers(MessageLogger ml, string groupId, CancellationToken ct)
        {
            using var section = ml.Section("GetEntraGroupMembers");
            
            var list = await entraApi.GetGroupMemberIds(groupId, ct);
            section.Add($"Count: {list.Count}");
            return list;
        }
    }
}
