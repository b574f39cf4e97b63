/*
 * Imports supplier invoices from an Agresso query view into the local database, turning each
 * voucher into one invoice header with its lines and one merged PDF of its attachments. Run lazily
 * opens one Entities context, loads every supplierinvoice_config row, and sets up the Agresso
 * client and PDF merger. It then fetches invoice lines either one day at a time or all at once,
 * and passes each batch to ImportSupplierInvoices. Each saved voucher is committed on its own. The
 * stored sync time moves forward only when something was imported and no voucher failed. Errors
 * are written to the sync config row, and the connection is closed in every case.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.QueryEngineService;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Melroro.Tools.Pdf;
using Melroro.Tools.Pdf.Converters;
using Melroro.Tools.Pdf.Exceptions;
using Melroro.Tools.Pdf.Interfaces;
using Serilog;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class SupplierInvoice
    {
        /// <summary>
        /// Sentinel for a missing due date: an imported Due_date equal to 1900-01-01 becomes a null
        /// str_due_date rather than a printed date.
        /// </summary>
        private readonly DateTime MIN_DATETIME = new DateTime(1900, 1, 1);

        /// <summary>
        /// Config and this class share the same ExternalSyncConfig object, so Config's properties
        /// always show that object's current parameter values.
        /// </summary>
        public SupplierInvoice(string dsn, ExternalSyncConfig syncConfig)
        {
            _syncConfig = syncConfig;
            Config = new ConfigClass(dsn, syncConfig);
        }

        internal ConfigClass Config { get; }

        /// <summary>
        /// Hämta supplier invoices för angiven period och på basis av de importera in dem i Melroro
        /// </summary>
        public void Run()
        {
            try
            {
                Log.Information("Start supplier invoice import from Agresso");

                // Startar om datum för import om föregående import gick bra
                if (_syncConfig.int_status == (int)StatusSync.FORCE)
                    _syncConfig.time_sync = null;

                // Loaded once per run and then searched in memory by SupplierinvoiceConfig for
                // every line; it stays null until Run reaches this point.
                SupplierinvoiceConfigList = Db.supplierinvoice_config.ToList();
                // Must run before any fetch, because GetSupplierInvoices, FindInvoiceFiles and
                // GetInvoiceFileBytes all use the client and merger factory set here.
                InitApiInstance();

                // Becomes true as soon as any batch saves at least one voucher; it alone decides
                // whether time_sync is advanced below.
                var processedSuccesfullyRows = false;
                var processedUnsuccesfullyRows = 0;

                // Loopa en hämtning per dag på de dagar som ska synkroniseras
                if (_syncConfig.time_sync != null)
                {
                    // Starts at midnight of the stored sync date and stops at the current time,
                    // one query per calendar day, today included. A time_sync two days ago at
                    // 14:00 gives three queries: two days ago, yesterday and today, each at 00:00.
                    for (DateTime importDate = new DateTime(_syncConfig.time_sync.Value.Year, _syncConfig.time_sync.Value.Month, _syncConfig.time_sync.Value.Day); importDate < DateTime.Now; importDate = importDate.AddDays(1))
                    {
                        Log.Information($"Get supplier invoices on {importDate}");
                        var invoices = GetSupplierInvoices(importDate);
                        Log.Information($"Found {invoices.Count}  supplier invoice lines on {importDate}");

                        // The import call is placed before the || so it runs for every day;
                        // written the other way round, short-circuiting would skip every day after
                        // the first successful one.
                        processedSuccesfullyRows = ImportSupplierInvoices(invoices, out int unprocessedInvoices) || processedSuccesfullyRows;
                        processedUnsuccesfullyRows += unprocessedInvoices;
                    }
                }
                else
                {
                    Log.Information("Get all supplier invoice lines");
                    // time_sync is null here, so GetSupplierInvoices adds no date criterion and
                    // the whole view is fetched.
                    var invoices = GetSupplierInvoices(_syncConfig.time_sync);
                    Log.Information($"Found {invoices.Count} supplier invoice lines");

                    processedSuccesfullyRows = ImportSupplierInvoices(invoices, out int unprocessedInvoices);
                    processedUnsuccesfullyRows += unprocessedInvoices;
                }

                // Vouchers that were saved stay saved. Throwing here sends the count to the catch
                // block as the sync error and leaves time_sync unchanged. Vouchers skipped for
                // attachment problems have no header yet, so the next run tries them again.
                if (processedUnsuccesfullyRows > 0)
                {
                    throw new Exception(processedUnsuccesfullyRows == 1 ? "1 faktura vart inte processad" : $"{processedUnsuccesfullyRows} fakturor vart inte processade");
                }

                // Vi uppdaterar time_sync endast om det hämtas leverantörsfakturor
                // För att annars kommer time_sync att bli fel, då den uppdateras innan Agresso-vyn kan hämta nya rows
                if (!processedSuccesfullyRows)
                    return;

                // The config row is read again through Db and changed there, and that tracked row
                // is what SaveChanges writes; _syncConfig itself is not modified at this point.
                var config = Db.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfig.id);
                if (config != null)
                    config.time_sync = DateTime.Now;

                Db.SaveChanges();
            }
            catch (Exception ex)
            {
                // Only the message is stored on the config row; the full exception goes to the
                // log.
                var config = Db.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncConfig.id);
                if (config != null)
                    config.str_syncerror = ex.Message;

                Db.SaveChanges();
                Log.Error(ex, ex.Message);
            }
            finally
            {
                // Runs after both the success path and the error path.
                CloseConnection();
            }
        }

        private void InitApiInstance()
        {
            // Each argument comes from a numbered sync parameter through ConfigClass.
            _agressoApi = IntegrationHelper.Instance(Config.AggressoEndpoint, Config.AggressoUsername, Config.AggressoPassword, Config.AggressoClient, Config.DomainUser, Config.DomainPassword);
            _pdfMergerFactory = new PdfMergerFactory(CreateFallbackConverter());
        }

        private IConverter CreateFallbackConverter()
        {
            // A configured endpoint ending in "/v2" selects the V2 converter with fixed
            // CloudConvert hosts; any other value is passed to the V1 converter as its endpoint.
            if (Config.CloudConvertEndpoint.EndsWith("/v2"))
            {
                return new CloudConvertConverterV2(new CloudConvertV2Api(
                        Config.CloudConvertApikey,
                        ZalsaLio.Core.Types.OutsideHost.Url("https://api.cloudconvert.com/v2"),
                        ZalsaLio.Core.Types.OutsideHost.Url("https://sync.api.cloudconvert.com/v2")
                ));
            }

            return new CloudConvertConverterV1(Config.CloudConvertEndpoint, Config.CloudConvertApikey);
        }

        /// <summary>
        /// With a date, only rows whose Last_Update equals that day (formatted yyyy-MM-dd) are
        /// requested; with null, no criterion is sent.
        /// </summary>
        private IReadOnlyCollection<Import.Models.SupplierInvoice> GetSupplierInvoices(DateTime? searchDate)
        {
            var searchCriteria = new List<SearchCriteriaProperties>();
            if (searchDate != null)
                searchCriteria.Add(new SearchCriteriaProperties {ColumnName = "Last_Update", FromValue = searchDate.Value.ToString("yyyy-MM-dd"), RestrictionType = "="});
            var viewDataAsXml = _agressoApi.GetViewDataAsXML(Config.AggressoView, searchCriteria.ToArray());
            var invoices = viewDataAsXml?.Root?.Elements("AgressoQE").ToList().Deserialize<Import.Models.SupplierInvoice>();
            // Drops lines with no account and lines whose account starts with "9" or "3". For
            // example, "4010" is kept and "3010" and "9100" are dropped.
            return invoices.Where(x => x.Account != null && (!x.Account.StartsWith("9") && !x.Account.StartsWith("3"))).ToList();
        }

        /// <summary>
        /// Majoriteten av koderna ersätter vi med nya men viktiga kolumner från våra befintliga fakturor är:
        /// 
        /// str_invoice_date (fakturans datum)
        /// str_due_date	(förfallodatum)
        /// str_invoice_number (fakturans nummer)
        /// str_organisation_number -> vi letar upp i vår importtabell på basis av apar_id
        /// 
        /// str_account_text -> exporteras inte så vi har lagt en temporär text där
        /// 
        /// int_locked -> 1, lås faktiskt detta på basis av melroro fakturan, 
        /// </summary>
        /// <returns>true om något laddats in</returns>
        private bool ImportSupplierInvoices(IReadOnlyCollection<Import.Models.SupplierInvoice> importSupplierInvoiceLines, out int unprocessedInvoices)
        {
            // Every imported line gets quantity 1; the amount carries the value.
            const int quantity = 1;
            unprocessedInvoices = 0;
            // An empty batch returns false, so it never counts toward advancing time_sync.
            if (!importSupplierInvoiceLines.Any())
                return false;

            var result = false;

            // One header is built per distinct voucher number. Voucher_no values that give null
            // from ToNullableInt are left out entirely.
            foreach (int? voucherNo in importSupplierInvoiceLines.Select(x => x.Voucher_no.ToNullableInt()).Where(x => x != null).Distinct().ToList())
            {
                // Hämtar fakturans grundlinjer och lägger till dem
                if (Db.SupplierInvoices.Any(x => x.int_company == _syncConfig.int_company && x.int_documentno == voucherNo))
                    continue;

                var invoicelines = new List<supplierinvoice_line>();

                // Lines are matched against the string form of the parsed number. The first
                // matching line is the header source for supplier, dates and invoice reference.
                var invoiceLines = importSupplierInvoiceLines.Where(x => x.Voucher_no == voucherNo.ToString()).ToList();
                var invoiceHeader = invoiceLines.FirstOrDefault();

                // The supplier is looked up by Apar_id in the imported supplier table. If none is
                // found, the header's supplier fields stay null and every line gets the text
                // "LevUE".
                var supplier = invoiceHeader == null ? null : Db.imported_supplier.Where(x => x.str_number == invoiceHeader.Apar_id).Select(x => new { x.str_name, x.str_our_customer_number, x.str_organisation_number }).FirstOrDefault();
                // Line numbers start at 1 and increase only for lines actually added, so lines
                // skipped for a missing work order leave no gap.
                var row = 1;

                foreach (var invoice in invoiceLines)
                {
                    // Dim_4 is matched against the work order id as text. A line with no matching
                    // work order is logged and left out of the invoice.
                    var workorder = Db.Workorder.Where(x => x.Id.ToString() == invoice.Dim_4).Select(x => new { x.Project0, int_project1 = x.Project1, int_project2 = x.Project2, x.Id, str_project = x.ProjectNumber }).FirstOrDefault();
                    if (workorder == null)
                    {
                        Log.Information($"Workorder {invoice.Dim_4} was not found");
                        continue;
                    }

                    // The project is found by the work order's three-part project key. It may be
                    // null, and then config selection falls back to the company and account rules.
                    var project = Db.project.Where(x => x.int_project0 == workorder.Project0 && x.int_project1 == workorder.int_project1 && x.int_project2 == workorder.int_project2).Select(x => new { x.id, x.str_no }).FirstOrDefault();
                    var _supplierinvoiceConfig = SupplierinvoiceConfig(project?.id, project?.str_no, invoice);

                    var invoiceLine = new supplierinvoice_line
                    {
                        str_account_number = invoice.Account,
                        str_profit_centre = string.Empty,
                        str_project = workorder.str_project,
                        dec_amount = invoice.Amount,
                        int_lineno = row,
                        str_auto = string.Empty,
                        int_insertspcs = 0,
                        int_locked = 1,
                        str_account_text = "???",
                        int_project0 = workorder.Project0,
                        int_project1 = workorder.int_project1,
                        int_project2 = workorder.int_project2,
                        int_sessionid = null,
                        time_created = DateTime.Now,
                        time_modified = null,
                        int_workorder = workorder.Id,
                        dec_quantity = quantity,
                        int_exclude = _supplierinvoiceConfig?.int_exclude,
                        dec_chargepercent = _supplierinvoiceConfig?.dec_chargepercent,
                        dec_overheadpercent = _supplierinvoiceConfig?.dec_overheadpercent,
                        dec_maxcharge = _supplierinvoiceConfig?.dec_maxcharge,
                        dec_invoicesum = invoice.Amount,
                        str_invoicetext = supplier == null ? "LevUE" : string.Empty, // Supplier-configurationen krockar med den här
                        str_article_no = _supplierinvoiceConfig?.str_article_no
                    };
                    row++;

                    invoicelines.Add(invoiceLine);
                }

                // When every line of a voucher was dropped, no header is written, so a later run
                // sees the voucher as new again.
                if (!invoicelines.Any())
                {
                    Log.Information($"No rows to import, skipping {voucherNo}");
                    continue;
                }

                // Attachments are fetched and merged before anything is saved. A voucher whose
                // attachments fail is counted as unprocessed and skipped whole, with no partial
                // rows.
                var invoiceFilesRaw = FindInvoiceFiles(invoiceHeader?.Voucher_no).ToList();
                if (!GetInvoiceFileBytes(invoiceFilesRaw, out byte[] invoiceFile))
                {
                    unprocessedInvoices++;
                    Log.Information($"Could not process all invoice images ({string.Join(",", invoiceFilesRaw.Select(x => x.File_name + "." + x.File_suffix))}), skipping {voucherNo}");
                    continue;
                }

                // Spara fakturaraden
                EntityFramework.SupplierInvoice supplierinvoice = new EntityFramework.SupplierInvoice
                {
                    // Lås hämtad faktura så bokföraren kan göra fördelning
                    int_documentno = voucherNo,
                    int_company = _syncConfig.int_company,
                    int_status = 3,
                    str_type_of_invoice = invoiceLines.Sum(x => x.Amount) > 0 ? "F" : "K",
                    str_supplier_number = invoiceHeader.Apar_id,
                    str_supplier_name = supplier?.str_name,
                    str_customer_number = supplier?.str_our_customer_number,
                    str_invoice_number = invoiceHeader.Ext_inv_ref,
                    str_organisation_number = supplier?.str_organisation_number,
                    str_profit_centre = string.Empty,
                    str_project = string.Empty,
                    int_constructionvat = 0,
                    dec_total = invoiceLines.Sum(x => x.Amount),
                    dec_cargo_fee = 0.0M,
                    dec_vat_amount = 0.0M,
                    str_currency_code = "SEK",
                    dec_currency_rate = 0.0M,
                    str_notes = string.Empty,
                    str_credit_number = string.Empty,
                    int_ignore_check_invnr = 0,
                    time_lock = invoiceHeader.Voucher_date,
                    int_project0 = 0,
                    int_project1 = 0,
                    int_project2 = 0,
                    str_invoice_date = invoiceHeader.Voucher_date.ToShortDateString(),
                    str_due_date = invoiceHeader.Due_date == MIN_DATETIME ? null : invoiceHeader.Due_date.ToShortDateString(),
                    int_exported = 0,
                    time_created = DateTime.Now,
                    time_modified = DateTime.Now,
                    int_lock_salesman = null,
                    int_lock_sessionid = null,
                    str_exporterror = string.Empty,

                    // utbrytning av fasta fält
                    str_auto_type_of_invoice = "F",
                    str_auto_supplier_number = invoiceHeader.Apar_id,
                    str_auto_supplier_name = supplier?.str_name,
                    str_auto_customer_number = supplier?.str_our_customer_number,
                    str_auto_invoice_number = invoiceHeader.Ext_inv_ref,
                    str_auto_organisation_number = supplier?.str_organisation_number,
                    str_auto_profit_centre = string.Empty,
                    str_auto_project = string.Empty,
                    int_auto_constructionvat = 0,
                    dec_auto_total = invoiceLines.Sum(x => x.Amount),
                    dec_auto_cargo_fee = 0.0M,
                    dec_auto_vat_amount = 0.0M,
                    str_auto_currency_code = "SEK",
                    dec_auto_currency_rate = 0.0M,
                    str_auto_credit_number = string.Empty,

                    int_linetemplate = 0,
                    int_processed_for_training = 0,
                    int_exclude_for_training = 1,

                    // Bugg i (auto) diff-vyerna i jobserver vid uppdatering av vissa fält, blir != null fel
                    str_proposed_accounts = null,
                    str_proposed_attesters = null,

                    str_hash = string.Empty,
                    int_automatic_suggestions = 0,
                    int_email = 0,
                    int_fraud_score = 0,

                    str_comments = string.Empty,
                    int_verifystatus = 1,
                    int_deleted = null
                };

                // The header is saved on its own first, so its id can be read right after and set
                // on each line and on the blob.
                Db.Entry(supplierinvoice).State = System.Data.Entity.EntityState.Added;
                Db.SaveChanges();

                foreach (var invoiceline in invoicelines)
                {
                    invoiceline.int_supplierinvoice = supplierinvoice.id;
                    Db.Entry(invoiceline).State = System.Data.Entity.EntityState.Added;
                }

                // Invoice is null when the voucher has no supported attachments, because
                // GetInvoiceFileBytes then succeeds without producing bytes.
                SupplierInvoiceBlob supplierInvoiceBlob = new SupplierInvoiceBlob
                {
                    Invoice = invoiceFile,
                    SupplierInvoiceId = supplierinvoice.id
                };

                Db.Entry(supplierInvoiceBlob).State = System.Data.Entity.EntityState.Added;
                // Lines and blob are saved together in one call; result turns true only after that
                // call returns.
                Db.SaveChanges();
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Configs are tried in a fixed order, and the first match at each step wins. The order is:
        /// same project id, then same project number (only when a project was found), then same
        /// company. Account rules are used only when none of these match.
        /// </summary>
        private supplierinvoice_config SupplierinvoiceConfig(int? projectId, string projectNumber, Import.Models.SupplierInvoice invoice)
        {
            var selectedConfig = SupplierinvoiceConfigList.FirstOrDefault(x => projectId != null && x.int_project == projectId)
                                 ?? SupplierinvoiceConfigList.FirstOrDefault(x => projectId != null && x.str_no == projectNumber)
                                 ?? SupplierinvoiceConfigList.FirstOrDefault(x => x.int_company == _syncConfig.int_company);

            if (selectedConfig != null)
                return selectedConfig;

            foreach (supplierinvoice_config currentConfig in SupplierinvoiceConfigList)
            {
                if (currentConfig.str_account_number == invoice.Account)
                {
                    return currentConfig;
                }

                // A trailing wildcard matches by prefix: config account "40*" matches invoice
                // account "4010" but not "4110". The exact match just above is tried first for
                // each config.
                if (currentConfig.str_account_number != null && currentConfig.str_account_number.Contains("*") && invoice.Account.StartsWith(currentConfig.str_account_number.Substring(0, currentConfig.str_account_number.IndexOf("*", StringComparison.CurrentCulture))))
                {
                    return currentConfig;
                }
            }

            return null;
        }


        private IEnumerable<SupplierInvoiceImage> FindInvoiceFiles(string voucherNo)
        {
            // Attachments are found by Doc_index_2 equal to the voucher number in the separate
            // file view.
            var viewDataAsXml = _agressoApi.GetViewDataAsXML(Config.AggressoInvoicefileView, new[] { new SearchCriteriaProperties { ColumnName = "Doc_index_2", FromValue = voucherNo, ToValue = voucherNo, RestrictionType = "=" } });
            // Only files whose suffix is on the supported list are kept, and any whose title is
            // "Faktura.html" is excluded.
            var invoices = viewDataAsXml.Root.Elements("AgressoQE").ToList().Deserialize<SupplierInvoiceImage>().Where(invoiceImage => IsSupportedFileFormat(invoiceImage.File_suffix) && invoiceImage.Title != "Faktura.html").ToList();
            Log.Information($"Invoice images found for {voucherNo}: {invoices.Count()}");
            return invoices;
        }

        private bool GetInvoiceFileBytes(IEnumerable<SupplierInvoiceImage> invoices, out byte[] fileData)
        {
            fileData = null;
            var invoiceImages = invoices.ToList();
            // No attachments counts as success; fileData stays null and the caller saves the
            // invoice without a merged file.
            if (!invoiceImages.Any())
                return true;

            var merger = _pdfMergerFactory.Create();

            Dictionary<SupplierInvoiceImage, Connected_Services.DocArchiveService.DocumentRevision> parsedDocuments = new Dictionary<SupplierInvoiceImage, Connected_Services.DocArchiveService.DocumentRevision>();

            // OrderBy puts false before true, so documents of type "LEVBILAGA" go last while the
            // order among the others is kept. Documents the archive returns as null are skipped.
            foreach (var invoiceImage in invoiceImages.OrderBy(x => x.Doc_type == "LEVBILAGA"))
            {
                var document = _agressoApi.GetDocument(invoiceImage.Doc_guid, invoiceImage.Doc_type);
                if (document != null)
                    parsedDocuments.Add(invoiceImage, document);
            }

            foreach (var image in parsedDocuments)
            {
                try
                {
                    // Each document's content is base64 text; it is decoded and handed to the
                    // merger with its original file name and suffix.
                    merger.AddDocument(Convert.FromBase64String(image.Value.FileContent), $"{image.Key.File_name}.{image.Key.File_suffix}");
                }
                catch (CloudConvertMinutesUsedUpException)
                {
                    // Avbryt här då vi inte kommer kunna processa resterande med mindre än att vänta
                    Log.Information("No more conversions on CloudConvert");
                    // Once conversion minutes are used up the rest cannot convert either, so the
                    // whole voucher is reported as failed and retried on a later run.
                    return false;
                }
                catch (CloudConvertFailedException e)
                {
                    // A single failed conversion is logged and that document is left out; the
                    // remaining documents are still merged.
                    Log.Error(e, e.Message);
                    Log.Information("Unable to convert file: " + e.RequestData);
                }
                catch (Melroro.Tools.Pdf.Exceptions.UnvalidPdfException e)
                {
                    // An invalid PDF is saved to disk for inspection and left out of the merge,
                    // and the loop continues.
                    LogFailedPdfConversions(e, image.Key.File_name, image.Key.File_suffix, Convert.FromBase64String(image.Value.FileContent));
                }
                catch (Exception e)
                {
                    Log.Error(e, e.Message);
                    // Any other error fails the voucher, so it is counted as unprocessed by the
                    // caller.
                    return false;
                }
            }

            // Merges only the documents that were added without error.
            fileData = merger.MergeDocuments();
            return true;
        }

        /// <summary>
        /// Writes the converted bytes as &lt;name&gt;.pdf and the original bytes with their own
        /// extension into logs/FailedPdfConversions/&lt;name&gt;/ under the application directory.
        /// Any I/O error is logged and swallowed, so saving these files can never stop the import.
        /// </summary>
        private static void LogFailedPdfConversions(Melroro.Tools.Pdf.Exceptions.UnvalidPdfException e, string originalFilename, string originalExtension, byte[] originalBytes)
        {
            Log.Error(e, e.Message);
            try
            {
                var failedConversionsDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "FailedPdfConversions");
                // Every path is checked against the failed-conversions root. A file name such as
                // "../x" would resolve outside it and throw an IOException, which the catch below
                // logs.
                var invalidFileDirectory = GetPathWithinDirectory(failedConversionsDirectory, Path.Combine(failedConversionsDirectory, originalFilename));
                if (!Directory.Exists(invalidFileDirectory))
                {
                    Directory.CreateDirectory(invalidFileDirectory);
                }

                var invalidPdfFileStream = File.Create(GetPathWithinDirectory(failedConversionsDirectory, Path.Combine(invalidFileDirectory, $"{originalFilename}.pdf")));
                invalidPdfFileStream.Write(e.Bytes, 0, e.Bytes.Length);
                invalidPdfFileStream.Close();

                var originalFileStream = File.Create(GetPathWithinDirectory(failedConversionsDirectory, Path.Combine(invalidFileDirectory, $"{originalFilename}.{originalExtension}")));
                originalFileStream.Write(originalBytes, 0, originalBytes.Length);
                originalFileStream.Close();
            }
            catch (Exception ee)
            {
                Log.Error(ee, ee.Message);
            }
        }

        private static string GetPathWithinDirectory(string baseDirectory, string path)
        {
            // A separator is appended before the prefix test so that a sibling such as
            // "FailedPdfConversionsX" does not count as inside the root. The comparison ignores
            // case.
            var root = Path.GetFullPath(baseDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            var fullPath = Path.GetFullPath(path);
            if (!fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase))
                throw new IOException($"Path {fullPath} is outside {root}");
            return fullPath;
        }

        /// <summary>
        /// Matching is exact and case-sensitive: "pdf" passes and "PDF" does not. A null suffix
        /// falls to the default and returns false.
        /// </summary>
        private static bool IsSupportedFileFormat(string extension)
        {
            switch (extension)
            {
                case "3fr":
                case "abw":
                case "ai":
                case "arw":
                case "azw":
                case "azw3":
                case "azw4":
                case "bmp":
                case "cbc":
                case "cbr":
                case "cbz":
                case "cdr":
                case "cgm":
                case "chm":
                case "cr2":
                case "crw":
                case "csv":
                case "dcr":
                case "djvu":
                case "dng":
                case "doc":
                case "docm":
                case "dot":
                case "dotx":
                case "dps":
                case "dwg":
                case "dxf":
                case "emf":
                case "eps":
                case "epub":
                case "erf":
                case "et":
                case "fb2":
                case "gif":
                case "heic":
                case "htm":
                case "html":
                case "htmlz":
                case "ico":
                case "jpeg":
                case "jpg":
                case "key":
                case "key.zip":
                case "lit":
                case "lrf":
                case "lwp":
                case "md":
                case "mobi":
                case "mos":
                case "mrw":
                case "nef":
                case "numbers":
                case "numbers.zip":
                case "odd":
                case "odp":
                case "ods":
                case "odt":
                case "orf":
                case "pages":
                case "pages.zip":
                case "pdb":
                case "pdf":
                case "pef":
                case "pml":
                case "png":
                case "ppm":
                case "pps":
                case "ppsx":
                case "ppt":
                case "pptm":
                case "pptx":
                case "prc":
                case "ps":
                case "psd":
                case "raf":
                case "raw":
                case "rb":
                case "rst":
                case "rtf":
                case "sda":
                case "sdc":
                case "sdw":
                case "sk":
                case "sk1":
                case "snb":
                case "svg":
                case "svgz":
                case "tcr":
                case "tex":
                case "tif":
                case "tiff":
                case "txt":
                case "txtz":
                case "vsd":
                case "webp":
                case "website":
                case "wmf":
                case "wpd":
                case "wps":
                case "x3f":
                case "xcf":
                case "xls":
                case "xlsm":
                case "xlsx":
                case "xps":
                case "zabw":
                    return true;
                default:
                    return false;
            }
        }

        private void CloseConnection()
        {
            // Closes only an open connection. If no context exists yet, reading Db here first
            // creates and opens one.
            if (Db.Database.Connection.State == ConnectionState.Open)
                Db.Database.Connection.Close();
        }

        /// <summary>
        /// The context is created and its connection opened on first use, then reused for the whole
        /// run.
        /// </summary>
        private EntityFramework.Entities Db
        {
            get
            {
                if (_db != null)
                    return _db;

                _db = EntityFramework.Entities.ConnectToSqlServer(Config.Dsn);
                _db.Database.Connection.Open();
                return _db;
            }
        }

        /// <summary>
        /// Maps the sync config's numbered string parameters to named settings. Each property reads
        /// the parameter at call time, so nothing is copied when the object is built.
        /// </summary>
        internal class ConfigClass
        {
            private readonly ExternalSyncConfig _syncConfig;

            public string Dsn { get; private set; }

            public string AggressoEndpoint => _syncConfig.str_parameter1;

            public string AggressoUsername => _syncConfig.str_parameter2;

            /// <summary>
            /// The password comes from parameter 4 and the client from parameter 3, which are not
            /// in the same order as the properties are listed.
            /// </summary>
            public string AggressoPassword => _syncConfig.str_parameter4;

            public string AggressoClient => _syncConfig.str_parameter3;

            public string AggressoView => _syncConfig.str_parameter5;

            public string AggressoInvoicefileView => _syncConfig.str_parameter6;

            public string CloudConvertEndpoint => _syncConfig.str_parameter9;

            public string CloudConvertApikey => _syncConfig.str_parameter10;

            public string DomainUser => _syncConfig.str_parameter11;
            public string DomainPassword => _syncConfig.str_parameter12;

            public ConfigClass(string dsn, ExternalSyncConfig syncConfig)
            {
                Dsn = dsn;
                _syncConfig = syncConfig;
            }
        }

        /// <summary>
        /// Builds a new instance for each call, so the context, config list and API client are
        /// never shared between runs.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            SupplierInvoice supplierInvoice = new SupplierInvoice(dsn, syncConfig);
            supplierInvoice.Run();
        }

        private readonly ExternalSyncConfig _syncConfig;
        private EntityFramework.Entities _db;
        /// <summary>
        /// Filled by Run before any invoice is imported; SupplierinvoiceConfig depends on it being
        /// set.
        /// </summary>
        private List<supplierinvoice_config> SupplierinvoiceConfigList;
        private IntegrationHelper _agressoApi;
        private PdfMergerFactory _pdfMergerFactory;
    }
}
