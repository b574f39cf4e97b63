using System.IO.Abstractions;
using System.Text;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.File;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    /// <summary>
    /// Imports every note file in the configured folder: parse, check customer and supplier, save
    /// through the EDI service, move the file to "history" and update the note's prices. A file
    /// that fails stays and is retried; it is logged from its second failure on.
    /// </summary>
    public abstract class BaseEdiFileImport : BaseExternalSync
    {
        protected readonly IEdiImportConfig _config;
        private readonly IEdiParser _ediParser;
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IPriceUpdater _priceUpdater;
        private readonly ISupplierNameResolver _supplierNameResolver;
        private readonly ILogger<BaseEdiFileImport> _logger;

        protected abstract string DefaultSupplierName { get; }

        /// <summary>
        /// Used when the file's encoding cannot be detected.
        /// </summary>
        protected Encoding DefaultEncoding { get; set; } = Encoding.UTF8;

        protected BaseEdiFileImport(IEdiImportConfig config, IEdiParser ediParser, IFileSystem fileSystem, IEdiService ediService, IPriceUpdater priceUpdater, ISupplierNameResolver supplierNameResolver, ILogger<BaseEdiFileImport> logger)
        {
            _config = config;
            _ediParser = ediParser;
            _fileSystem = fileSystem;
            _ediService = ediService;
            _priceUpdater = priceUpdater;
            _supplierNameResolver = supplierNameResolver;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            if (!_fileSystem.Directory.Exists(_config.Folder))
                throw new System.IO.DirectoryNotFoundException("Folder doesn't exists: " + _config.Folder);

            var files = _fileSystem.Directory.GetFiles(_config.Folder);
            InvalidFileChecker.Instance.Reset(DateTime.Now.AddDays(-1));
            if (!files.Any())
                return NoChanges();

            var supplierName = _supplierNameResolver.TryResolve(_config.SupplierNumber, out var name) ? name : DefaultSupplierName;
            var hasChanges = false;
            foreach (var file in files)
            {
                var content = _fileSystem.File.ReadAllText(file, _fileSystem.DetectFileEncoding(file, DefaultEncoding));
                if (!_ediParser.TryParse(content, out var edi) || !IsValidCustomer(edi) || !IsValidSupplierName(edi, supplierName))
                {
                    if (InvalidFileChecker.Instance.HasBeenCheckedBefore(file, _config.SyncId))
                        _logger.LogWarning("Edi import for {SupplierName}: invalid file {file}", supplierName, file);
                    continue;
                }

                var result = _ediService.Import(new ImportEdiModel(edi, _config));
                if (!result.Success)
                {
                    _logger.LogError("Edi {SupplierName}: Import failed ({file})", supplierName, file);
                    continue;
                }

                InvalidFileChecker.Instance.MarkAsImported(file);
                MoveFileToHistoryFolder(file);
                _priceUpdater.UpdateEdiPrices(result.Id.GetValueOrDefault(), _config.SkipArticleUnitMatch);
                hasChanges = true;
            }

            return Completed(hasChanges);
        }

        /// <summary>
        /// The note's customer must equal the configured one, ignoring case.
        /// </summary>
        protected virtual bool IsValidCustomer(Edi edi)
            => !string.IsNullOrEmpty(edi.CustomerNumber) && edi.CustomerNumber.Equals(_config.CustomerNumber, StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// The note's supplier name must start with the expected name, ignoring case.
        /// </summary>
        protected virtual bool IsValidSupplierName(Edi edi, string supplierName)
            => edi.SupplierName?.StartsWith(supplierName, StringComparison.OrdinalIgnoreCase) == true;

        /// <summary>
        /// Moves the file into a "history" subfolder, with a GUID added to its name.
        /// </summary>
        private void MoveFileToHistoryFolder(string filename)
        {
            var path = _fileSystem.Path;
            var historyFolder = path.Combine(path.GetDirectoryName(filename), "history");
            _fileSystem.Directory.CreateDirectory(historyFolder);
            _fileSystem.File.Move(filename, path.Combine(historyFolder, path.GetFileNameWithoutExtension(filename) + Guid.NewGuid() + path.GetExtension(filename)));
        }
    }
}
