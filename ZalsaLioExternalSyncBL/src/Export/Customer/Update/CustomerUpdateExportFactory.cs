/*
 * Selects and builds the customer update exporter. AppliesTo accepts customer models whose
 * IsUpdate is true, the opposite of the create factory's test. Create builds a
 * CustomerUpdateExport over a repository made from the config's client id, secret and public key.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.Customer.Update;

public class CustomerUpdateExportFactory : IBLExportFactory
{
    private readonly IBLRepositoryFactory _repositoryFactory;

    public CustomerUpdateExportFactory(IBLRepositoryFactory repositoryFactory)
    {
        _repositoryFactory = repositoryFactory;
    }
        
    public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.Customer;

    public bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType 
               && model.IsUpdate();
    }

    public IBLExportProvider Create(ExportSyncConfig config)
    {
        return new CustomerUpdateExport(_repositoryFactory.Create(config.ClientId, config.ClientSecret, config.PublicKey));
    }
}
