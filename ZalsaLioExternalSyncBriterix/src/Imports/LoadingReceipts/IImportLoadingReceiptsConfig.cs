/*
 * Settings read by the loading-receipt import: a path, a default project and a company number.
 */
namespace ZalsaLio.ExternalSync.Briterix.Imports.LoadingReceipts {
    public interface IImportLoadingReceiptsConfig {
        string Path { get; }
        string DefaultProject { get; }
        int Company { get; }
    }
}
