/*
 * Registers the supplier-create provider for SUPPLIER models that are not updates. Create builds a
 * fresh repository for each provider from the config's client id, secret and public key.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.Supplier.Create
{
	public class SupplierCreateExportFactory : IBLExportFactory
	{
		private readonly IBLRepositoryFactory _repositoryFactory;

		public SupplierCreateExportFactory(IBLRepositoryFactory repositoryFactory)
		{
			_repositoryFactory = repositoryFactory;
		}

		public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.SUPPLIER;

		/// <summary>
		/// Update models of this type are rejected here.
		/// </summary>
		public bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == this.ExternalSyncObjectType && !model.IsUpdate();

		public IBLExportProvider Create(ExportSyncConfig config)
		{
			return new SupplierCreateExport(_repositoryFactory.Create(config.ClientId, config.ClientSecret,config.PublicKey));
		}
	}
}
