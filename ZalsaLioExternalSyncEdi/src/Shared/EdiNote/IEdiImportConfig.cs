/*
 * Settings for EDI note import: the source folder, the supplier and customer numbers, a unit-match
 * skip flag and a sync id.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public interface IEdiImportConfig : IExternalSyncConfig
    {
        string Folder { get; }
        int? SupplierNumber { get; }
        string CustomerNumber { get; }
        bool SkipArticleUnitMatch { get; }
        int SyncId { get; }
    }
}
