/*
 * Contract for downloading, extracting, deleting and reading files, each addressed by a path
 * string.
 */
namespace ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces
{
    public interface IFileManager
    {
        void Download(string url, string fileName);
        void Extract(string sourceFile, string fileToExtract, string targetFolder);
        void Delete(string path);
        string Read(string path);
    }
}
