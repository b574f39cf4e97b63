/*
 * Imports item references modified after a start time from the remote itemReferences endpoint into
 * the article alias store for one company. Run clears the company's aliases first on a resync,
 * then lists the matching records. It passes each one to the service's Import through
 * ImportItemReferencesModel.
 */
using ZalsaLio.Core.Services.ImportedArticleAlias;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ItemReferences;

public class ImportItemReferences : BaseExternalSync
{
    private readonly ImportItemReferencesConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedArticleAliasService _service;

    public ImportItemReferences(
        ImportItemReferencesConfig config,
        IBusinessCentralApiClient client,
        IImportedArticleAliasService service
    )
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        Endpoint endpoint;
        var count = false;
        {
            endpoint = new Endpoint(_config.Url, "itemReferences")
            {
                OdataFilter = new ODataFilter<ItemReference>(
                    DateGreaterThan<ItemReference>
                        .Value(a => a.systemModifiedAt, _config.FetchFrom.ToUniversalTime())
                ).Build()
            };
            foreach (var itemReference in _client.List<ItemReference>(endpoint).Result)
            {
                _service.Import(new ImportItemReferencesModel(_config, itemReference));
                // Becomes true on the first imported reference and stays false when nothing
                // matched.
                count = true;
            }
        }

        return Completed(count, null);
    }
}
