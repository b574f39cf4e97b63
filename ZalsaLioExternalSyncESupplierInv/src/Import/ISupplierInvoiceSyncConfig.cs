/*
 * Read-only settings for a supplier invoice sync. CompanyId and FetchFrom are nullable, so either
 * may be absent.
 */
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Import
{
    public interface ISupplierInvoiceSyncConfig
    {
        int? CompanyId { get; }
        DateTime? FetchFrom { get; }
        string[] PeppolIds { get; }
        string BaseUrl { get; }
        ReferenceType ReferenceType { get; }
        bool IsResync { get; }
    }
}
