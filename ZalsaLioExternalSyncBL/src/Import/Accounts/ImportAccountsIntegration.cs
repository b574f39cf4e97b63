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
            // .Result blocks until the request ends. A failed request surfaces as an
            // AggregateException and stops the run.
            var accounts = _client.List<AccountResponse>(new Endpoint(_config.Url, $"account")).Result.ToList();

            if (!accounts.Any())
            {
                return NoChanges();
            }

            // On resync, all imported accounts are deleted only once the API has listed some, and
            // are replaced by them; a failed or empty fetch leaves them as they are.
            if (_config.Resync)
            {
                _importService.DeleteAll(_config.CompanyId);
            }

            foreach (var account in accounts)
            {
                _importService.Import(new ImportAccountModel(account, _config));
            }

            return CompletedWithChanges();
        }
    }
}
