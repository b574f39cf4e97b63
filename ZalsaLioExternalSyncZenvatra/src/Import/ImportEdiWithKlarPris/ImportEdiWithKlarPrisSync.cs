/*
 * Imports supplier order confirmations from a configured folder. Each file is parsed into an EDI
 * note and matched to a local supplier, using the supplieridentification value in supplier
 * parameters and the wholesaler list fetched from KlarPris. Its articles are then created or
 * updated, and the note is stored through the EDI service. The factory is chosen by sync type and
 * wires a fresh parser and KlarPris client to the services it shares with every sync it creates.
 * Run loads the supplier, category and wholesaler lookups once and returns no changes if any of
 * them is empty; it then walks the files in one pass. A file that imports is marked, moved into a
 * history subfolder and has its EDI prices updated, while a file that fails stays in the folder
 * for a later run.
 */
using System;
using System.Collections.Generic;
using System.IO.Abstractions;
using System.Net.Http;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using ZalsaLio.Core.SharedKernel.File;
using ZalsaLio.ExternalSync.Zenvatra.Import.Parser;
using ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Handlers;
using System.Linq;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Models;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions;
using Ardalis.GuardClauses;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris
{
    /// <summary>
    /// Selected when a sync config's ResourceType equals ImportZenvatraEdiWithKlarPris; holds the
    /// injected services that every created sync receives.
    /// </summary>
    public class ImportEdiWithKlarPrisSyncFactory : IExternalSyncFactory
    {
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly IMelroroArticleService _articleService;
        private readonly ILogger<ImportEdiWithKlarPrisSync> _logger;
        private readonly IPriceUpdater _priceUpdater;

        public ImportEdiWithKlarPrisSyncFactory(IFileSystem fileSystem, IEdiService ediService,
            ILogger<ImportEdiWithKlarPrisSync> logger, IMelroroArticleService articleService, IPriceUpdater priceUpdater)
        {
            _fileSystem = fileSystem;
            _ediService = ediService;
            _logger = logger;
            _articleService = articleService;
            _priceUpdater = priceUpdater;
        }

        public bool AppliesTo(Core.Types.__ExternalSync.ExternalSyncConfig externalSyncConfig) =>
            externalSyncConfig.ResourceType is (int)ExternalSyncType.ImportZenvatraEdiWithKlarPris;

        /// <summary>
        /// Wraps the raw config so its numbered parameters read as named settings; the new parser
        /// logs through the same logger as the sync.
        /// </summary>
        public IExternalSync Create(Core.Types.__ExternalSync.ExternalSyncConfig syncConfig)
        {
            var config = new ZenvatraWithKlarPrisImportConfig(syncConfig);
            var parser = new EdiParser(_logger);
            var klarPrisApi = new KlarPrisApiClient();

            return new ImportEdiWithKlarPrisSync(config, _fileSystem, _ediService, parser, _articleService, klarPrisApi, _priceUpdater, _logger);
        }
    }

    public class ImportEdiWithKlarPrisSync : BaseExternalSync
    {
        private readonly IEdiWithArticleImportConfig _syncConfig;
        private readonly IFileSystem _fileSystem;
        private readonly IEdiService _ediService;
        private readonly ILogger<ImportEdiWithKlarPrisSync> _logger;
        private readonly IZenvatraEdiParser _zenvatraEdiParser;
        private readonly IMelroroArticleService _articleService;
        private readonly IKlarPrisApi _klarPrisApi;
        private readonly IPriceUpdater _priceUpdater;

        /// <summary>
        /// Label used in every log message of this sync and passed to EdiHandler.TryCreateEdi.
        /// </summary>
        const string DEFAULTSUPPLIERNAME = "priweb";

        public ImportEdiWithKlarPrisSync(IEdiWithArticleImportConfig config, IFileSystem fileSystem,
            IEdiService ediService, IZenvatraEdiParser zenvatraEdiParser, IMelroroArticleService articleService,
            IKlarPrisApi klarPrisApi, IPriceUpdater priceUpdater, ILogger<ImportEdiWithKlarPrisSync> logger)
        {
            _syncConfig = config;
            _fileSystem = fileSystem;
            _ediService = ediService;
            _logger = logger;
            _zenvatraEdiParser = zenvatraEdiParser;
            _articleService = articleService;
            _klarPrisApi = klarPrisApi;
            _priceUpdater = priceUpdater;
        }

        /// <summary>
        /// Returns NoChanges when the folder has no files or any lookup comes back empty, otherwise
        /// Completed with true once at least one file imported. A null or empty Folder,
        /// CustomerNumber or KlarPrisUrl throws from the guards, and a missing directory throws
        /// DirectoryNotFoundException.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            Ardalis.GuardClauses.Guard.Against.NullOrEmpty(_syncConfig.Folder, nameof(_syncConfig.Folder));
            Ardalis.GuardClauses.Guard.Against.NullOrEmpty(_syncConfig.CustomerNumber, nameof(_syncConfig.CustomerNumber));
            Ardalis.GuardClauses.Guard.Against.NullOrEmpty(_syncConfig.KlarPrisUrl, nameof(_syncConfig.KlarPrisUrl));

            if (!_fileSystem.Directory.Exists(_syncConfig.Folder))
            {
                throw new System.IO.DirectoryNotFoundException("Folder doesn't exists: " + _syncConfig.Folder);
            }

            // GetFiles lists only the top level, so files already moved into the history subfolder
            // are not picked up again.
            var files = _fileSystem.Directory.GetFiles(_syncConfig.Folder);
            
            // Runs on every pass, before the empty-folder check, with a cutoff one day before now.
            CheckFileHelper.Instance.Reset(DateTime.Now.AddDays(-1));
            if (!files.Any())
            {
                return NoChanges();
            }

            var hasDoneAnyChanges = false;

            // Lookups are built once per run and reused for every file.
            var articleSuppliersList = _articleService.ListArticleSuppliersWithSupplierIdentification();
            var articleSuppliersDictionary = SuppliersToDictionary(articleSuppliersList);

            if (!articleSuppliersDictionary.Any())
            {
                _logger.LogError("Edi import with articles for {DefaultSupplierName}: Could not find suppliers with parameters. Check parameter values.", DEFAULTSUPPLIERNAME);
                return NoChanges();
            }

            var articleCategoryList = _articleService.FindArticleCategoryBySupplierIdentification();
            var categoriesDictionary = CategoriesToDictionary(articleCategoryList);

            if (!categoriesDictionary.Any())
            {
                _logger.LogError("Edi import with articles for {DefaultSupplierName}: Could not find category with parameters. Check parameter values.", DEFAULTSUPPLIERNAME);
                return NoChanges();
            }

            var endpoint = new Endpoint(_syncConfig.KlarPrisUrl, Paths.GETWHOLESALERS,
                _syncConfig.KlarPrisApiKey, _syncConfig.KlarPrisToken);

            // Blocks on the async call, so an exception from the API surfaces out of Run; ToList
            // materializes the wholesalers once for all files.
            var klarPrisSuppliers = _klarPrisApi.GetCustomerWholesalers(endpoint).GetAwaiter().GetResult().ToList();

            if (!klarPrisSuppliers.Any())
            {
                _logger.LogError("Edi import with articles for {DefaultSupplierName}: Did not receive suppliers from KlarPris.", DEFAULTSUPPLIERNAME);
                return NoChanges();
            }

            var articleHandler = new ArticleHandler(_klarPrisApi, _articleService, _syncConfig, _logger);

            foreach (var file in files)
            {
                // A file that cannot become a note is skipped and left in the folder; the warning
                // is written only when HasBeenCheckedBefore returns true for this file and sync
                // id.
                if (!EdiHandler.TryCreateEdi(ReadFileContent(file), file, _zenvatraEdiParser, _syncConfig, DEFAULTSUPPLIERNAME, _logger, out var edi))
                {
                    if (CheckFileHelper.Instance.HasBeenCheckedBefore(file, _syncConfig.SyncId))
                    {
                        _logger.LogWarning("Edi import for {DefaultSupplierName}: Could not handle create edi for file {file}", DEFAULTSUPPLIERNAME, file);
                    }

                    continue;
                }

                // Resolves the note's supplier against both the local identification map and the
                // KlarPris wholesalers; the out value feeds the article step, and ImportEdi later
                // reads edi.SupplierNumber.
                if (!EdiHandler.TrySetSupplierNo(edi, articleSuppliersDictionary, klarPrisSuppliers, out var processingSupplier))
                {
                    var supplierName = edi.SupplierName;

                    if (CheckFileHelper.Instance.HasBeenCheckedBefore(file, _syncConfig.SyncId))
                    {
                        _logger.LogWarning("Edi import for {DefaultSupplierName}: Invalid supplier {supplierName} for file {file}", DEFAULTSUPPLIERNAME, supplierName, file);
                    }

                    continue;
                }

                // Nothing returned from this call is checked before the EDI import below.
                articleHandler.ImportOrUpdateArticle(edi, processingSupplier, categoriesDictionary, file);

                // On failure the file is neither marked nor moved, so the next run processes it
                // again.
                if (!ImportEdi(edi, file, out var importResult))
                {
                    _logger.LogError("Edi import for {DefaultSupplierName}: Could not handle import edi for file {file}", DEFAULTSUPPLIERNAME, file);
                    continue;
                }

                // Marking and moving happen before the price update, so an exception from
                // UpdateEdiPrices leaves the file already in history.
                CheckFileHelper.Instance.MarkAsImported(file);
                MoveFileToHistoryFolder(file);

                // Id falls back to 0 when the import result carries no id.
                _priceUpdater.UpdateEdiPrices(importResult.Id.GetValueOrDefault(), _syncConfig.SkipArticleUnitMatch);

                hasDoneAnyChanges = true;
            }

            return Completed(hasDoneAnyChanges, null);
        }

        /// <summary>
        /// Reads the whole file as text in the encoding detected for it, through the file system
        /// abstraction so tests can substitute it.
        /// </summary>
        private string ReadFileContent(string filename)
        {
            //Read content from original file.
            var detectedEncoding = _fileSystem.DetectFileEncoding(filename);
            return _fileSystem.File.ReadAllText(filename, detectedEncoding);
        }

        /// <summary>
        /// Groups suppliers by the supplieridentification value in their Parameter query string and
        /// maps each supplier name to its number. For example, Parameter
        /// "supplieridentification=ab&amp;x=1" on supplier "North" with number 7 yields {"ab":
        /// {"North": 7}}. Suppliers with a null Parameter, no such key or an empty value are left
        /// out. A key repeated inside one Parameter, or the same name twice under one
        /// identification, throws ArgumentException from ToDictionary or Add.
        /// </summary>
        private Dictionary<string, Dictionary<string, int?>> SuppliersToDictionary(IEnumerable<IArticleSupplierModelResult> suppliers)
        {
            var data = new Dictionary<string, Dictionary<string, int?>>();

            foreach (var supplier in suppliers)
            {
                var value = supplier.Parameter?
                    .Split('&')
                    .Select(p => p.Split('='))
                    .ToDictionary(pair => pair[0], pair => pair.Length > 1 ? pair[1] : "");

                // The key match is exact and case-sensitive; for a part like "a=b=c" only "b" is
                // kept as the value.
                if (value != null && value.TryGetValue("supplieridentification", out var supplierIdentification))
                {
                    if (!string.IsNullOrEmpty(supplierIdentification))
                    {
                        if (!data.ContainsKey(supplierIdentification))
                        {
                            data[supplierIdentification] = new Dictionary<string, int?>();
                        }

                        data[supplierIdentification].Add(supplier.Name, supplier.SupplierNumber);
                    }
                }
            }

            return data;
        }

        /// <summary>
        /// Same parsing and grouping as SuppliersToDictionary, but it maps category names to
        /// CategoryNumber under each identification.
        /// </summary>
        private Dictionary<string, Dictionary<string, int?>> CategoriesToDictionary(IEnumerable<IArticleCategoryModelResult> categories)
        {
            var data = new Dictionary<string, Dictionary<string, int?>>();

            foreach (var supplier in categories)
            {
                var value = supplier.Parameter?
                    .Split('&')
                    .Select(p => p.Split('='))
                    .ToDictionary(pair => pair[0], pair => pair.Length > 1 ? pair[1] : "");

                if (value != null && value.TryGetValue("supplieridentification", out var supplierIdentification))
                {
                    if (!string.IsNullOrEmpty(supplierIdentification))
                    {
                        if (!data.ContainsKey(supplierIdentification))
                        {
                            data[supplierIdentification] = new Dictionary<string, int?>();
                        }

                        data[supplierIdentification].Add(supplier.Name, supplier.CategoryNumber);
                    }
                }
            }

            return data;
        }

        /// <summary>
        /// Sets importResult in both outcomes; it returns false with an error log when the EDI
        /// service reports no success.
        /// </summary>
        private bool ImportEdi(EdiNoteDto edi, string file, out IImportEdiModelResult importResult)
        {
            var model = new ImportZenvaTraEdiModel(edi, _syncConfig);
            // The model has no supplier of its own, so the number resolved earlier in Run is
            // copied onto it.
            model.Supplier = edi.SupplierNumber;

            importResult = _ediService.Import(model);
            if (!importResult.Success)
            {
                _logger.LogError("Edi {DefaultSupplierName}: Import failed ({file})", DEFAULTSUPPLIERNAME, file);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Moves the file into a history folder beside it and adds a new GUID to the base name:
        /// "in/order.xml" becomes "in/history/order{guid}.xml". CreateDirectory does nothing when
        /// the folder already exists.
        /// </summary>
        private void MoveFileToHistoryFolder(string filename)
        {
            var fullPath = _fileSystem.Path.GetFullPath(filename);
            var newPath = _fileSystem.Path.Combine(_fileSystem.Path.GetDirectoryName(filename), "history");
            var toFilePath = _fileSystem.Path.Combine(newPath, $"{_fileSystem.Path.GetFileNameWithoutExtension(filename)}{Guid.NewGuid().ToString()}{_fileSystem.Path.GetExtension(filename)}");

            _fileSystem.Directory.CreateDirectory(newPath);

            // File.Move throws when the target exists, so any file already at that path is deleted
            // first.
            if (_fileSystem.File.Exists(toFilePath))
            {
                _fileSystem.File.Delete(toFilePath);
            }

            _fileSystem.File.Move(fullPath, toFilePath);
        }
    }
}
