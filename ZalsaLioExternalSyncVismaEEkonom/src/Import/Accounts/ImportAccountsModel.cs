/*
 * Adapts one fetched account to the IImportedAccountModel the import service stores, copying
 * fields and turning nullable flags into fixed values.
 */
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Accounts
{
    public class ImportAccountsModel : IImportedAccountModel
    {
        private readonly Account _account;
        private readonly ImportAccountsConfig _config;

        public int? Company => _config.CompanyId;

        public string Number => _account.Number;

        public string Text => _account.Name;

        public DateTime? Created => null;

        /// <summary>
        /// ModifiedUtc is converted with ToLocalTime to the machine's local time zone, and it stays
        /// null when absent.
        /// </summary>
        public DateTime? Modified => _account.ModifiedUtc?.ToLocalTime();

        /// <summary>
        /// Only true maps to 1, while false and null both map to 0, so these two fields are never
        /// null.
        /// </summary>
        public int? ProjectAllowed => _account.IsProjectAllowed == true ? 1 : 0;

        public int? ProfitCentreAllowed => _account.IsCostCenterAllowed == true ? 1 : 0;

        /// <summary>
        /// A missing IsActive counts as inactive: null gives true, true gives false, and false
        /// gives true.
        /// </summary>
        public bool Inactive => !_account.IsActive ?? true;

        public int? NoExport => null;

        public ImportAccountsModel(Account account, ImportAccountsConfig config)
        {
            _account = account;
            _config = config;
        }
    }
}
