/*
 * Runs one import pass over a configured folder of Momentum XML files. Each top-level file is
 * parsed into a Felanmalan, checked with ShouldImport and handed to the workorder import service.
 * It is then moved under a unique name to the error, ignored or processed subfolder, so the next
 * pass does not read it again. Old ignored and processed files are deleted first. The result
 * reports whether anything was imported and whether the error folder holds files.
 */
using System;
using System.Linq;
using System.IO;
using System.IO.Abstractions;
using System.Xml;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.File;
using Microsoft.Extensions.Logging;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    public class ImportWorkorder : BaseExternalSync
    {
        private readonly ImportWorkorderConfig _config;
        private readonly IFileSystem _fileSystem;
        private readonly IWorkorderImportService _workorderImportService;
        private readonly ILogger _logger;

        public ImportWorkorder(ImportWorkorderConfig config, IFileSystem fileSystem, IWorkorderImportService workorderImportService, ILogger<ImportWorkorder> logger)
        {
            _config = config;
            _fileSystem = fileSystem;
            _workorderImportService = workorderImportService;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            // A missing root folder ends the run with an exception rather than a result.
            if (!_fileSystem.Directory.Exists(_config.Folder))
            {
                throw new DirectoryNotFoundException("Folder doesn't exists: " + _config.Folder);
            }

            var didChange = false;

            var errorFolder = Path.Combine(_config.Folder, "error");
            var ignoreFolder = Path.Combine(_config.Folder, "ignored");
            var processedFolder = Path.Combine(_config.Folder, "processed");
            _fileSystem.Directory.CreateDirectory(errorFolder);
            _fileSystem.Directory.CreateDirectory(ignoreFolder);
            _fileSystem.Directory.CreateDirectory(processedFolder);
            // Files in ignored and processed whose last write is more than 30 days old are
            // deleted; the error folder is not cleaned here.
            CleanupFolder(ignoreFolder, DateTime.Now.AddDays(-30));
            CleanupFolder(processedFolder, DateTime.Now.AddDays(-30));

            // GetFiles lists only the root folder's own files, so the three subfolders are not
            // rescanned.
            var allFiles = _fileSystem.Directory.GetFiles(_config.Folder);
            if (!allFiles.Any())
            {
                return NoChanges();
            }

            foreach (var file in allFiles)
            {
                if (!TryConvertFileToFelanmalan(file, out var felanmalan))
                {
                    _fileSystem.File.Move(file, Path.Combine(errorFolder, UniqueFilename(file)));
                    continue;
                }

                if (!felanmalan.ShouldImport())
                {
                    _fileSystem.File.Move(file, Path.Combine(ignoreFolder, UniqueFilename(file)));
                    continue;
                }

                // The file is moved only after Import returns. If Import throws, the exception
                // ends the run and the file stays in place to be read again on the next pass.
                _workorderImportService.Import(new ImportModel(felanmalan, _config));
                didChange = true;
                _fileSystem.File.Move(file, Path.Combine(processedFolder, UniqueFilename(file)));
            }

            // Counts every file in the error folder, including ones left from earlier passes, so
            // the error is reported on each run until they are removed.
            var errors = _fileSystem.Directory.GetFiles(errorFolder).Length;
            if (errors > 0) return Completed(didChange, r => r.ReportError($"{errors} file(s) has errors")); 

            return Completed(didChange);

        }

        /// <summary>
        /// E.g. "order.xml" becomes "order_&lt;guid&gt;.xml", so files with the same name do not
        /// collide in the target folder.
        /// </summary>
        private static string UniqueFilename(string file)
        {
            return $"{Path.GetFileNameWithoutExtension(file)}_{Guid.NewGuid()}{Path.GetExtension(file)}";
        }

        private void CleanupFolder(string folder, DateTime threshold)
        {
            foreach (var file in _fileSystem.Directory.GetFiles(folder))
            {
                var fileLastModified = _fileSystem.File.GetLastWriteTime(file);

                if (fileLastModified < threshold)
                {
                    _fileSystem.File.Delete(file);
                }
            }
        }

        /// <summary>
        /// Reads the file with its detected encoding and deserializes it with DTDs ignored and no
        /// resolver. Any exception is logged and gives false, as does a null result.
        /// </summary>
        private bool TryConvertFileToFelanmalan(string file, out Felanmalan felanmalan)
        {
            felanmalan = null;
            try
            {
                var encoding = _fileSystem.DetectFileEncoding(file);
                var contents = _fileSystem.File.ReadAllText(file, encoding);
                var serializer = new XmlSerializer(typeof(Felanmalan));
                using (TextReader reader = new StringReader(contents))
                using (var xmlReader = XmlReader.Create(reader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }))
                {
                    felanmalan = (Felanmalan)serializer.Deserialize(xmlReader);
                }
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Import {file} failed: {message}", file, e.Message);
                return false;
            }
            return felanmalan is not null;
        }
    }
}
