/*
 * Declares the asynchronous operations of a portal admin API client. These are lookups of users,
 * companies and subdivisions, export calls for companies, installations, subdivisions and users
 * that each yield an int, deletions, and updates to a user's company and subdivision links. The
 * interface itself imposes no order on these calls.
 */
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Response;
using ZalsaLio.BackgroundWorkers.ExportEnvironments.Service;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient
{
    public interface IPortalAdminApiClient
    {
        Task<bool> UserExists(string email);
        Task<int> ExportCompany(CreateCompanyRequest companyRequest);
        Task<int> ExportInstallation(CreateInstallationRequest createInstallationRequest);
        /// <summary>
        /// The company id is passed as its own argument, separate from the request, even though
        /// CreateSubdivisionRequest also carries a CompanyId.
        /// </summary>
        Task<int> ExportSubdivision(CreateSubdivisionRequest createSubdivisionRequest, int portalAdminCompanyId);
        Task<int> ExportUser(CreateUserRequest createUserRequest);
        /// <summary>
        /// The GetUser overloads are told apart by argument type: an int returns a single
        /// GetUserResponse, and a string returns GetUsersResponse.
        /// </summary>
        Task<GetUserResponse> GetUser(int portalAdminUserDbId);
        Task<GetUsersResponse> GetUser(string portalAdminUserId);
        Task<GetSubdivisionsResponse> GetSubdivision(int portalAdminCompanyId, int melroroCompanyId);
        Task<GetCompanyByFiscalIdResponse> GetCompanyByVatNumber(string vatNumber);
        Task<GetSubdivisionsResponse> GetSubdivisionsByUser(int portalAdminCompanyId, int? salesmanPortalAdminUserDbId);
        Task DeleteExportedInstallation(int installationId);
        Task DeleteExportedSubdivision(int companyId, int subdivisionId);
        Task UpdateSubdivisionOnUser(UpdateSubdivisionOnUserRequest updateSubdivisionOnUserRequest);
        Task UpdateDetailsOnUser(UpdateDetailsOnUserRequest updateDetailsOnUserRequest);
        Task RemoveUserFromSubdivision(RemoveUserFromSubdivisionRequest removeUserFromSubdivisionRequest);
        Task AddOrUpdateCompanyOnUser(AddOrUpdateCompanyOnUserRequest addOrUpdateCompanyOnUser);
        Task RemoveUserFromCompany(RemoveUserFromCompanyRequest removeUserFromSubdivisionRequest);
    }
}
