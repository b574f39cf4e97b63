/*
 * Selects and builds the customer create exporter. AppliesTo accepts only customer models whose
 * IsUpdate is false, and Create builds a repository from the config's client id, secret and public
 * key and gives it to a new CustomerCreateExport.
 */
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.Customer.Create;

public class CustomerCreateExportFactory : IBLExportFactory
{
    private readonly IBLRepositoryFactory _repositoryFactory;

    public CustomerCreateExportFactory(IBLRepositoryFactory repositoryFactory)
    {
        _repositoryFactory = repositoryFactory;
    }

    public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.Customer;


    public bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType 
               && !model.IsUpdate();
    }

    public IBLExportProvider Create(ExportSyncConfig config)
    {
        return new CustomerCreateExport(_repositoryFactory.Create(config.ClientId, config.ClientSecret, config.PublicKey));
    }
}
