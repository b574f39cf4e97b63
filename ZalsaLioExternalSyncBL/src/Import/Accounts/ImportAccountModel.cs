/*
 * Adapts one account from the API listing to the imported-account model, taking the company from
 * the sync config and fixed values where the API gives nothing.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Accounts
{
    public class ImportAccountModel : IImportedAccountModel
    {
        private readonly AccountResponse _accountResponseItem;
        private readonly ImportAccountsConfig _config;

        public ImportAccountModel(AccountResponse accountResponseItem, ImportAccountsConfig config)
        {
            _accountResponseItem = accountResponseItem;
            _config = config;
        }

        /// <summary>
        /// Comes out as int.MinValue when the sync config has no company.
        /// </summary>
        public int? Company => _config.CompanyId;
        public string Number => _accountResponseItem.Id;
        public string Text => _accountResponseItem.Name;
        public System.DateTime? Created => null;
        public System.DateTime? Modified => null;
        /// <summary>
        /// Fixed at 1 for every imported account, whatever the API returns.
        /// </summary>
        public int? ProjectAllowed => 1;
        public int? ProfitCentreAllowed => 1;
        /// <summary>
        /// An account that is closed in the API is imported as inactive.
        /// </summary>
        public bool Inactive => _accountResponseItem.Closed;
        public int? NoExport => null;
    }
}
