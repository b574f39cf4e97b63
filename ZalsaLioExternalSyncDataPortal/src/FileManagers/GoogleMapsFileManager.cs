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
        /// name except kml returns without doing anything. Only the entry fileToExtract is written.
        /// </summary>
        public void Extract(string sourceFile, string fileToExtract, string targetFolder)
        {
            if (sourceFile.EndsWith("kml"))
            {
                throw new NotSupportedException(".kml is not a compressed file.");
            }

            if (sourceFile.EndsWith("zip"))
            {
                // A fileToExtract left in targetFolder by an earlier run is overwritten.
                using (var archive = ZipFile.OpenRead(sourceFile))
                {
                    archive.GetEntry(fileToExtract).ExtractToFile(Path.Combine(targetFolder, fileToExtract), true);
                }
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
