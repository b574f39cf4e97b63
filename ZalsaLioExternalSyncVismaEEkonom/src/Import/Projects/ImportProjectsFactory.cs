/*
 * Produces ImportProjects jobs for configurations of the V2 project type. Each Create builds a new
 * config, token manager and API repository, while the project service and token repository are
 * shared across jobs.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Projects;

public class ImportProjectsFactory : IExternalSyncFactory
{
	private readonly IImportedProjectService _importedProjectservice;
	private readonly ITokenRepository _tokenRepository;

	public ImportProjectsFactory(IImportedProjectService importedProjectservice, ITokenRepository tokenRepository)
	{
		_importedProjectservice = importedProjectservice;
		_tokenRepository = tokenRepository;
	}

	public IExternalSync Create(ExternalSyncConfig syncConfig)
	{
		var config = new ImportProjectsConfig(syncConfig);
		// Reading CompanyId here throws for a configuration without a company, before the job is
		// built.
		var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
		var repository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);

		return new ImportProjects(repository, _importedProjectservice, config);
	}
	public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2Projects;
}
