/*
 * Imports the chart of accounts from the Visma.net v1/account endpoint into the imported-account
 * service for the configured company. On resync the company's accounts are deleted first. Accounts
 * returned with the config's last-modified filter are then each imported as an
 * ImportChartOfAccountsModel.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ChartOfAccounts
{
    public class ImportChartOfAccounts : BaseExternalSync
    {
        private readonly ImportChartOfAccountsConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedAccountService _service;

        public ImportChartOfAccounts(ImportChartOfAccountsConfig config, IVismaNetApiClient client, IImportedAccountService service)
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

            var endpoint = new Endpoint(_config.Url, "v1/account")
            {
                LastModified = _config.FetchFrom
            };

            var response = _client
                .List<ChartOfAccountsAccount>(endpoint);
            
            // Becomes true once the loop imports an account. Completed therefore gets false for an
            // empty response, unlike the article import, which returns NoChanges.
            var hasAccounts = false;
            foreach (var account in response.Result)
            {
                _service.Import(new ImportChartOfAccountsModel(_config, account));
                hasAccounts = true;
            }

            return Completed(hasAccounts);
        }
    }
}
