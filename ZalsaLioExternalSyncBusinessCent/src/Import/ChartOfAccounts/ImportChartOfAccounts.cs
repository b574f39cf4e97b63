/*
 * Imports accounts changed since a start time from the remote chartOfAccounts endpoint into the
 * local account store for one company. Run can first clear the company's records, then lists
 * accounts through the API client. It hands each account to the service wrapped in
 * ImportChartOfAccountsModel, which exposes the remote fields plus the configured company id.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ChartOfAccounts;

internal class ImportChartOfAccountsModel : IImportedAccountModel
{
    private readonly Account _account;
    private readonly ImportChartOfAccountsConfig _config;

    public ImportChartOfAccountsModel(Account account, ImportChartOfAccountsConfig config)
    {
        _account = account;
        _config = config;
    }

    public int? Company => _config.CompanyId;
    public string Number => _account.Number;
    public string Text => _account.Name;
    public int? ProjectAllowed => _account.ProjectAllowed;
    public int? ProfitCentreAllowed => _account.ProfitCentreAllowed;
    public bool Inactive => _account.Inactive;
    /// <summary>
    /// Maps the flag to 1 when set and 0 otherwise, so it is never null.
    /// </summary>
    public int? NoExport => _account.NoExport ? 1 : 0;
}

public class ImportChartOfAccounts : BaseExternalSync
{
    private readonly ImportChartOfAccountsConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IImportedAccountService _service;

    public ImportChartOfAccounts(
        ImportChartOfAccountsConfig config,
        IBusinessCentralApiClient client,
        IImportedAccountService service
    )
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        // On a resync, DeleteAll runs before the fetch, so a failed List call leaves the company's
        // records already removed.
        if (_config.Resync)
        {
            _service.DeleteAll(_config.CompanyId);
        }

        Endpoint endpoint;
        var count = false;
        {
            endpoint = new Endpoint(_config.Url, "chartOfAccounts")
            {
                OdataFilter = new ODataFilter<Account>(
                    DateGreaterThan<Account>.Value(
                        a => a.time_modified,
                        _config.FetchFrom.ToUniversalTime()
                    )
                ).Build()

            };
            // .Result blocks, and on failure it throws an AggregateException that wraps the
            // client's error.
            foreach (var account in _client.List<Account>(endpoint).Result)
            {
                _service.Import(new ImportChartOfAccountsModel(account, _config));
                count = true;
            }
        }

        return Completed(count, null);
    }
}
