namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Sync types (ResourceType) of exports; the value is ExternalSyncType.ExportBusinessCentral.
    /// </summary>
    public enum ExternalSyncExportType
    {
        ExportCustomer = 350
    }
}
