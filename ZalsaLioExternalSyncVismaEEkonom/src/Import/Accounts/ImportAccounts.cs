/*
 * Imports accounts from the remote API into the local imported-account store. ImportAccountsConfig
 * reads the sync config. When its status is Resync, Run first deletes every stored account of the
 * company and FetchFrom becomes null. Otherwise FetchFrom is the stored Sync value. Each fetched
 * account is wrapped in an ImportAccountsModel and passed to the import service, and the result
 * reports whether any account was fetched.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Accounts
{
    public class ImportAccounts : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedAccountService _importedAccountService;
        private readonly ImportAccountsConfig _config;

        public ImportAccounts(
            IVismaEEkonomiRepository vismaEEkonomiRepository,
            IImportedAccountService importedAccountService,
            ImportAccountsConfig config
            )
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedAccountService = importedAccountService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // The delete must run before the fetch loop; run after it, it would also remove the
            // accounts imported in this run.
            if (_config.Resync)
            {
                _importedAccountService.DeleteAll(_config.CompanyId);
            }

            var changes = false;
            // Every yielded account counts as a change, whether or not the service stores anything
            // new; an empty fetch gives Completed(false).
            foreach (var account in _vismaEEkonomiRepository.GetAccounts(_config.FetchFrom))
            {
                _importedAccountService.Import(new ImportAccountsModel(account, _config));
                changes = true;
            }

            return Completed(changes);
        }
    }

    public class ImportAccountsConfig
    {
        private readonly ExternalSyncConfig _config;

        public int CompanyId
        {
            get => _config.Company ?? throw new NullReferenceException("Company is null");
        } 

        public string BaseUrl => _config.Parameter1;

        public string ClientId => _config.Parameter2;

        public string ClientSecret => _config.Parameter3;

        public string IdentityBaseUrl => _config.Parameter4;

        /// <summary>
        /// Status is an int compared with the Resync enum value; any other status means an
        /// incremental run.
        /// </summary>
        public bool Resync => _config.Status == (int)Core.Types.Enums.ExternalSyncStatus.Resync;

        /// <summary>
        /// On resync the stored Sync value is ignored and null is passed to the fetch, to match the
        /// full delete in Run. Otherwise Sync is passed on as it is, and it may itself be null.
        /// </summary>
        public DateTime? FetchFrom
        { 
            get
            {
                if (Resync)
                {
                    return null;
                }
                else
                {
                    return _config.Sync;
                }
            }
        }

        public ImportAccountsConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
