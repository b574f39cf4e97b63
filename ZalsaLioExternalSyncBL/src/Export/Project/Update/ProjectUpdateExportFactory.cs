/*
 * Registers the project-update provider for PROJECT models whose IsUpdate is true. Each Create
 * call builds a new repository, and with it a new session cache, from the config's client id,
 * secret and public key.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.Project.Update
{
	public class ProjectUpdateExportFactory : IBLExportFactory
	{
		private readonly IBLRepositoryFactory _repositoryFactory;
		private readonly ISalesmanService _salesmanService;

		public ProjectUpdateExportFactory(IBLRepositoryFactory repositoryFactory, ISalesmanService salesmanService)
		{
			_repositoryFactory = repositoryFactory;
			_salesmanService = salesmanService;
		}

		public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.PROJECT;

		public bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == this.ExternalSyncObjectType && model.IsUpdate();

		public IBLExportProvider Create(ExportSyncConfig config)
		{
			// The salesman service is passed through unchanged so the provider can resolve manager
			// names.
			return new ProjectUpdateExport(_repositoryFactory.Create(config.ClientId, config.ClientSecret,config.PublicKey), _salesmanService);
		}
	}
}
