namespace ZalsaLio.ExternalSync.BusinessCentral.Export;

/// <summary>
/// Sync type (ResourceType) of the Business Central exports: ExternalSyncType.ExportBusinessCentral,
/// as ExportsFactory and ExternalSyncExportType.ExportCustomer.
/// </summary>
public enum ExternalSyncTypes
{
    BusinessCentral2 = 350
}
