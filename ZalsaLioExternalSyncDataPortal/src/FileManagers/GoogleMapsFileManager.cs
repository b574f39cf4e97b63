using System.IO.Compression;
using System.Net;
using System.Xml.Xsl;
using ZalsaLio.ExternalSync.DataPortal.Imports.Interfaces;
using System.IO;
using System;

namespace ZalsaLio.ExternalSync.DataPortal.FileManagers
{
    public class GoogleMapsFileManager : IFileManager
    {
        public void Download(string url, string fileName)
        {
            var client = new WebClient();
            var uri = new Uri(url);

            client.DownloadFile(uri, fileName);
        }

        /// <summary>
        /// Only names ending in "zip" are extracted, and the check is case-sensitive. Any other
        /// name except kml returns without doing anything.
        /// </summary>
        public void Extract(string sourceFile, string fileToExtract, string targetFolder)
        {
            if (sourceFile.EndsWith("kml"))
            {
                throw new NotSupportedException(".kml is not a compressed file.");
            }

            if (sourceFile.EndsWith("zip"))
            {
                // This throws if a file to be extracted already exists in targetFolder.
                ZipFile.ExtractToDirectory(sourceFile, targetFolder);
            }
        }

        public void Delete(string path)
        {
            System.IO.File.Delete(path);
        }

        public string Read(string path)
        {
            return System.IO.File.ReadAllText(path);
        }
    }
}
