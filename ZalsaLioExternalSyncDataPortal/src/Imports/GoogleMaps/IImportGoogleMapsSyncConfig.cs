/*
 * Extends the Dataportal import settings with a file extension, redeclaring the identity column,
 * URL and file name members.
 */
namespace ZalsaLio.ExternalSync.DataPortal.Imports.GoogleMaps
{
    public interface IImportGoogleMapsSyncConfig : Dataportal.IImportDataportalSyncConfig
    {
        string IdentityColumn { get; }
        string Url { get; }
        string FileNameWithoutExtension { get; }
        string FileExtension { get; }
    }
}
