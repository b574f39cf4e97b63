/*
 * Maps one Visma.net account to the imported-account model: AccountCode becomes Number,
 * Description becomes Text, and the company comes from the config.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.ChartOfAccounts
{
    internal class ImportChartOfAccountsModel : IImportedAccountModel
    {
        private readonly ImportChartOfAccountsConfig _config;
        private readonly ChartOfAccountsAccount _account;

        public ImportChartOfAccountsModel(ImportChartOfAccountsConfig config, ChartOfAccountsAccount account)
        {
            _config = config;
            _account = account;
        }

        public int? Company => _config.CompanyId;

        public string Number => _account.AccountCode;

        public string Text => _account.Description;

        /// <summary>
        /// Every imported account is marked as allowing projects and profit centres and as active,
        /// whatever the source account holds; NoExport stays null.
        /// </summary>
        public int? ProjectAllowed => 1;

        public int? ProfitCentreAllowed => 1;

        public bool Inactive => false;

        public int? NoExport => null;
    }
}
