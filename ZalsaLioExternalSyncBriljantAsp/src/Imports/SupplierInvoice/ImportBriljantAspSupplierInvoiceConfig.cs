/*
 * Reads the supplier invoice import settings from the sync config's generic parameters on each
 * property access rather than copying them. Parameters 2 to 5 hold the endpoint, username,
 * password and client id, and a non-numeric client id becomes 0.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.SupplierInvoice
{
    public class ImportBriljantAspSupplierInvoiceConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public string SoapEndpoint => _syncConfig.Parameter2;
        public string SoapPassword => _syncConfig.Parameter4;
        public string SoapUsername => _syncConfig.Parameter3;
        public int ClientId => int.TryParse(_syncConfig.Parameter5, out var id) ? id : 0;
        public int? CompanyId => _syncConfig.Company;
        public bool Resync => _syncConfig.Status == (int)ExternalSyncStatus.Resync;

        public int? SyncKey => GetSyncKey();

        public ImportBriljantAspSupplierInvoiceConfig(ExternalSyncConfig externalSyncConfig)
        {
            _syncConfig = externalSyncConfig;
        }

        /// <summary>
        /// Returns null during a resync or when the stored key is missing or not an int, which the
        /// repository turns into regunr above 0.
        /// </summary>
        private int? GetSyncKey()
        {
            if (Resync)
            {
                return null;
            }

            return int.TryParse(_syncConfig.SyncKey, out var syncKey)
                ? (int?)syncKey
                : null;
        }
    }
}
