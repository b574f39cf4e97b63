/*
 * Builds a UsersSync for sync configs whose resource type is Salesman_MicrosoftEntra. AppliesTo
 * selects the config. Create turns it into a UsersSyncConfig and wraps a new HttpClient in a new
 * EntraApi. It passes both to UsersSync along with the injected logger, repository and salesman
 * import service.
 */
using System.Net.Http;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Imports;

public class UsersSyncFactory : IExternalSyncFactory
{
    private readonly ILogger<UsersSync> _logger;
    private readonly IHttpClientFactory _httpClientFactory;
    private readonly IUsersRepository _repository;
    private readonly ISalesmanImportService _salesmanImportService;

    public UsersSyncFactory(ILogger<UsersSync> logger, IHttpClientFactory httpClientFactory, IUsersRepository repository, ISalesmanImportService salesmanImportService)
    {
        _logger = logger;
        _repository = repository;
        _httpClientFactory = httpClientFactory;
        _salesmanImportService = salesmanImportService;
    }

    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        // ResourceType is compared as an int, so the enum value is cast.
        return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.Salesman_MicrosoftEntra;
    }

    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = UsersSyncConfig.Create(syncConfig);
        // A new EntraApi per Create gives each sync its own cached token, while the injected
        // repository and services are shared by every sync created.
        var api = new EntraApi(_httpClientFactory.CreateClient(), config);
        return new UsersSync(_logger, config, _repository, api, _salesmanImportService);
    }
}
