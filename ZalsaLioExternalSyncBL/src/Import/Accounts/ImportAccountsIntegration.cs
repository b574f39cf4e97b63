using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.ExternalSync.BL.ApiClient;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.ExternalSync.BL.ApiClient.Interface;
using System.Linq;

namespace ZalsaLio.ExternalSync.BL.Import.Accounts
{
    /// <summary>
    /// Fetches all Company's accounts from the API and imports them to imported account.
    /// </summary>
    public class ImportAccountsIntegration : BaseExternalSync
    {
        private readonly ImportAccountsConfig _config;
        private readonly IBjornLundenApiClient _client;
        private readonly IImportedAccountService _importService;

        public ImportAccountsIntegration(ImportAccountsConfig config, IBjornLundenApiClient client, IImportedAccountService importService)
        {
            _config = config;
            _client = client;
            _importService = importService;
        }

        public override IExternalSyncResult Run()
        {
            // On resync, all imported accounts are deleted before the fetch. An empty API list
            // then leaves the company with none, and no changes are reported.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            // .Result blocks until the request ends. A failed request surfaces as an
            // AggregateException and stops the run.
            var accounts = _client.List<AccountResponse>(new Endpoint(_config.Url, $"account")).Result.ToList();

            if (!accounts.Any())
            {
                return NoChanges();
            }

            foreach (var account in accounts)
            {
                _importService.Import(new ImportAccountModel(account, _config));
            }

            return CompletedWithChanges();
        }
    }
}
