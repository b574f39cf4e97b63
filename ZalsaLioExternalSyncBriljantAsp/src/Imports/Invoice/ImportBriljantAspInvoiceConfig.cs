/*
 * Wraps an ExternalSyncConfig and maps its generic parameter slots to the Briljant SOAP settings
 * and the sync options.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.Invoice;

public class ImportBriljantAspInvoiceConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public string SoapEndpoint => _syncConfig.Parameter3;
    public string SoapUsername => _syncConfig.Parameter4;
    public string SoapPassword => _syncConfig.Parameter5;
    /// <summary>
    /// A missing or non-numeric Parameter6 gives client id 0.
    /// </summary>
    public int ClientId => int.TryParse(_syncConfig.Parameter6, out var i) ? i : 0;
    public int? CompanyId => _syncConfig.Company;
    public int? SyncKey => GetSyncKey();
    public bool Resync => _syncConfig.Status == (int)ExternalSyncStatus.Resync;

    public ImportBriljantAspInvoiceConfig(ExternalSyncConfig syncConfig)
    {
        _syncConfig = syncConfig;
    }

    private int? GetSyncKey()
    {
        // Resync forces a null key so the import refetches everything. An unparsable stored key
        // also yields null.
        if (Resync)
            return null;

        if (int.TryParse(_syncConfig.SyncKey, out var i))
            return i;

        return null;
    }
}
