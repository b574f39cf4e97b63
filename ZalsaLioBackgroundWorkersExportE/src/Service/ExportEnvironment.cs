/*
 * Runs one pass of the portal-admin sync, and is called repeatedly by the worker. Start reads
 * three settings, then calls four stages in a fixed order. Subdivisions come first, because the
 * user stage looks up each user's company subdivision and takes its first entry; new users,
 * leaving users and detail updates follow. Per-user failures in the middle two stages are logged,
 * and those users are tried again on a later pass; a failure in the first or last stage ends the
 * pass. _lastStart is the only state kept between passes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;
using ZalsaLio.Core.Infrastructure.Company;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.SharedKernel.Constants;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Service
{
    /// <summary>
    /// Keeps the portal admin in step with this environment while login_portaladmin_active is 1: every company gets a
    /// subdivision of the portal company (system_portaladmin_companyid) on this installation
    /// (system_portaladmin_endpointid), every user that qualifies a portal user in its company's subdivision, users
    /// that no longer qualify leave the portal company, and linked users changed since the last pass get their
    /// details updated.
    /// </summary>
    public class ExportEnvironment : IExportEnvironment
    {
        private readonly IPortalAdminApiClient _portalAdminApiClient;
        private readonly ICompanyRepository _companyRepository;
        private readonly ISalesmanRepository _salesmanRepository;
        private readonly IMetaSettingRepository _metaSettingRepository;
        private readonly ILogger<ExportEnvironment> _logger;
        /// <summary>
        /// Lower bound for the modified-users query. It starts at construction time, so the first
        /// pass sends no changes made before the service existed. It moves forward only after a
        /// pass finishes without throwing, so a failed pass repeats the same window.
        /// </summary>
        private DateTime _lastStart = DateTime.Now;

        public ExportEnvironment(IPortalAdminApiClient portalAdminApiClient, ICompanyRepository companyRepository,
            ISalesmanRepository salesmanRepository, IMetaSettingRepository metaSettingRepository, ILogger<ExportEnvironment> logger)
        {
            _portalAdminApiClient = portalAdminApiClient;
            _companyRepository = companyRepository;
            _salesmanRepository = salesmanRepository;
            _metaSettingRepository = metaSettingRepository;
            _logger = logger;
        }

        public async Task Start()
        {
            // Any value other than "1", or a missing setting, skips the whole pass.
            if (_metaSettingRepository.GetProperty(MetaSetting.LOGIN_PORTAL_ADMIN_ACTIVE)?.Value != "1")
            {
                return;
            }

            // int.Parse of an empty or non-numeric string throws FormatException, so a missing
            // setting ends the pass before any portal call.
            var companyId = int.Parse(_metaSettingRepository.GetProperty(MetaSetting.SYSTEM_PORTAL_ADMIN_COMPANY_ID)?.Value ?? "");
            var endpointId = int.Parse(_metaSettingRepository.GetProperty(MetaSetting.SYSTEM_PORTAL_ADMIN_ENDPOINT_ID)?.Value ?? "");
            // Taken before the stages run, so users changed during the pass are sent again next
            // time rather than missed.
            var started = DateTime.Now;

            await ExportSubdivisions(companyId, endpointId);
            await ExportUsers(companyId, endpointId);
            await DisableUsers(companyId);
            await UpdateUsers(companyId, _lastStart);
            // Reached only if no stage threw.
            _lastStart = started;
        }

        private async Task ExportSubdivisions(int companyId, int endpointId)
        {
            // Holds only the subdivisions created in this pass, so they can be deleted if saving
            // fails.
            var exported = new List<int>();
            var updated = new List<IUpdateSubdivisionOnCompanyDto>();
            foreach (var company in _companyRepository.GetCompaniesWithoutSubdivision())
            {
                // A subdivision the portal already holds for the company is taken as it is.
                var subdivisionId = (await _portalAdminApiClient.GetSubdivision(companyId, company.Id)).data?.FirstOrDefault()?.subdivisionId ?? 0;
                if (subdivisionId == 0)
                {
                    subdivisionId = await _portalAdminApiClient.ExportSubdivision(new CreateSubdivisionRequest
                    {
                        CompanyId = companyId,
                        Data = new CreateSubdivisionDataRequest { SubdivisionName = company.Name, ExternalCompanyId = company.Id, InstallationId = endpointId, VatNumber = company.VatNumber }
                    }, companyId);
                    exported.Add(subdivisionId);
                }
                // Found and newly created subdivisions are both recorded, so every listed
                // company's link is stored in one update.
                updated.Add(new UpdateSubdivisionOnCompanyDto { Id = company.Id, SubdivisionId = subdivisionId });
            }

            if (!updated.Any())
            {
                return;
            }

            try
            {
                // One save for all companies; if it throws, none of this pass's links are taken as
                // stored.
                _companyRepository.UpdateSubdivisionOnCompanies(updated);
            }
            catch
            {
                // The subdivisions this pass created are taken back, so the next pass creates them again.
                foreach (var subdivisionId in exported)
                {
                    await _portalAdminApiClient.DeleteExportedSubdivision(companyId, subdivisionId);
                }
                // Rethrown after the cleanup, which ends Start before the user stages.
                throw;
            }
            _logger.LogInformation("Portal admin: {count} companies got a subdivision.", updated.Count);
        }

        private async Task ExportUsers(int companyId, int endpointId)
        {
            // Each user is handled in its own try, so one failure does not stop the rest.
            foreach (var user in _salesmanRepository.GetUsersWithoutPortalAdminConnection())
            {
                try
                {
                    // The portal knows a user by e-mail; one it already holds is joined to the portal company.
                    int userDbId;
                    if (await _portalAdminApiClient.UserExists(user.Email))
                    {
                        // First throws when the lookup returns no entries; the catch logs it, and
                        // the user is tried again on the next pass.
                        userDbId = (await _portalAdminApiClient.GetUser(user.Email)).data.First().userDbId;
                        await _portalAdminApiClient.AddOrUpdateCompanyOnUser(new AddOrUpdateCompanyOnUserRequest { userId = user.Email, companyId = companyId });
                    }
                    else
                    {
                        userDbId = await _portalAdminApiClient.ExportUser(new CreateUserRequest
                        {
                            data = new CreateUserDataRequest { companyId = companyId, userId = user.Email, userName = user.Name, phoneNumber = user.Mobile, active = true, properties = new PropertyRequest[0] }
                        });
                    }

                    // Needs the company's subdivision from the earlier stage; First throws when
                    // there is none.
                    var subdivision = (await _portalAdminApiClient.GetSubdivision(companyId, user.CompanyId)).data.First();
                    await _portalAdminApiClient.UpdateSubdivisionOnUser(new UpdateSubdivisionOnUserRequest
                    {
                        userId = user.Email,
                        companyId = companyId,
                        externalCompanyUser = user.Username,
                        endpointId = endpointId,
                        subdivisionDefinition = new UpdateSubdivisionOnUserDefinitionRequest { subdivisionId = subdivision.subdivisionId, externalCompanyNumber = user.CompanyId, externalCompanyId = user.CompanyId.ToString() }
                    });
                    // Stored only after every portal call has succeeded, so a partly exported user
                    // is not marked as connected locally.
                    _salesmanRepository.SavePortalAdminLogin(user.Id, user.Email, userDbId);
                    _logger.LogInformation("Portal admin: user {email} (salesman {id}) is portal user {userDbId}.", user.Email, user.Id, userDbId);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Portal admin: user {email} (salesman {id}) was not exported.", user.Email, user.Id);
                }
            }
        }

        private async Task DisableUsers(int companyId)
        {
            foreach (var user in _salesmanRepository.GetUsersWithPortalAdminToDisable())
            {
                try
                {
                    // Without a stored portal id there is nothing to remove remotely, but the
                    // local link is still cleared.
                    if (user.PortalAdminUserDbId.HasValue)
                    {
                        await _portalAdminApiClient.RemoveUserFromCompany(new RemoveUserFromCompanyRequest { userDbId = user.PortalAdminUserDbId.Value, companyId = companyId });
                    }
                    _salesmanRepository.ClearSalesmanPortalAdminUserDbId(user.Id);
                    _logger.LogInformation("Portal admin: user {userId} (salesman {id}) left the portal company.", user.PortalAdminUserId, user.Id);
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Portal admin: user {userId} (salesman {id}) was not disabled.", user.PortalAdminUserId, user.Id);
                }
            }
        }

        private async Task UpdateUsers(int companyId, DateTime since)
        {
            // Only linked users are sent. There is no per-user catch here, so one failed call ends
            // the pass and _lastStart stays put.
            foreach (var user in _salesmanRepository.GetModifiedUsers(since).Where(x => x.PortalAdminUserDbId.HasValue))
            {
                await _portalAdminApiClient.UpdateDetailsOnUser(new UpdateDetailsOnUserRequest
                {
                    data = new UpdateDetailsOnUserDataRequest { userDbId = user.PortalAdminUserDbId.Value, userId = user.PortalAdminUserId, companyId = companyId, userName = user.Name, phoneNumber = user.Mobile, properties = new PropertyRequest[0] }
                });
            }
        }
    }
}
