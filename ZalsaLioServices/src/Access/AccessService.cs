/*
 * Application-layer entry point for access changes. Each call wraps the incoming model in an
 * adapter DTO and hands it straight to the access repository, with no checks and no return value.
 */
using ZalsaLio.Core.Infrastructure.Access;
using ZalsaLio.Core.Services.Access;

namespace ZalsaLio.Services.Access
{
    public class AccessService : IAccessService
    {
        private readonly IAccessRepository _accessRepository;

        public AccessService(IAccessRepository accessRepository)
        {
            _accessRepository = accessRepository;
        }

        public void SynchronizeAccessGroups(ISynchronizeAccessGroupsModel model)
        {
            _accessRepository.SynchronizeAccessGroups(new SynchronizeAccessGroupsDto(model));
        }

        public void AddResourceAccess(IAddResourceAccessModel model)
        {
            _accessRepository.AddResourceAccess(new AddResourceAccessDto(model));
        }
    }
}
