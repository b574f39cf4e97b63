/*
 * Holds two small types. EmptySupplierInvoice is the result returned when the status filter skips
 * an invoice; all of its values are null. UpdateStatus carries a supplier invoice id and the
 * status to set, as the failure path uses.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.SupplierInvoice;

public class EmptySupplierInvoice: IExternalSyncExportResult
{
    public string DebugData => null;
    public int? ReadBackId => null;
    public Guid? GuidId => null;
    public string UpdateId => null;
}

/// <summary>
/// Immutable pair passed to the supplier invoice service; the export's catch block uses it with the
/// ExportFailed status.
/// </summary>
public class UpdateStatus : IUpdateStatusModel
{
    public UpdateStatus(int supplierInvoiceId, SupplierInvoiceStatus status)
    {
        SupplierInvoiceId = supplierInvoiceId;
        Status = status;
    }

    public int SupplierInvoiceId { get; }
    public SupplierInvoiceStatus Status { get; }
}
