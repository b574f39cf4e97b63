/*
 * Contract that EntraApi implements: GetUsersDelta returns one page whose links go to
 * GetUsersNextLink, while the other two methods return complete lists across all pages.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api;

public interface IEntraApi
{
    Task<DeltaModel<UserModel>> GetUsersDelta(CancellationToken cancellationToken);
    Task<List<UsersManagersResponse>> GetUsersManagers(CancellationToken cancellationToken);

    Task<DeltaLinkModel<UserModel>> GetUsersNextLink(string nextLink, CancellationToken cancellationToken);

    Task<List<string>> GetGroupMemberIds(string groupId, CancellationToken cancellationToken);
}
