/*
 * Imports invoices from an Agresso query-engine view into imported_invoice rows for one company.
 * Run calls the steps in a fixed order: the constructor reads connection settings and a start date
 * from the sync config, Resync may wipe the company's earlier imports, GetData queries the view
 * one voucher date at a time, ImportedInvoiceAdapter turns matching rows into entities linked to
 * pre-invoices by document number, and ImportInvoices inserts them. _fetchFrom is the shared
 * state: the constructor sets it, GetData advances it, and ImportedInvoiceAdapter reads it
 * afterwards. A successful run moves time_sync forward only when rows were inserted, and a failure
 * stores its message instead.
 */
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.QueryEngineService;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    /// <summary>
    /// Imports ERP invoices whose description starts with "Melroro:" as imported_invoice rows for
    /// the configured company, linked to pre-invoices by document number.
    /// </summary>
    public class Invoice
    {
        private const string SYNC_NAME = "Agresso-import fakturor";
        private readonly string _dsn;
        /// <summary>
        /// Start of the fetch window. It is not readonly because GetData moves it one day per
        /// query, so after GetData returns it lies past the last day queried.
        /// </summary>
        private DateTime _fetchFrom;
        private readonly string _aggressoEndpoint;
        private readonly string _aggressoUsername;
        private readonly string _aggressoPassword;
        private readonly string _aggressoClient;
        private readonly string _aggressoDomainUser;
        private readonly string _aggressoDomainPassword;
        private readonly string _aggressoViewName;
        /// <summary>
        /// Null when the config has no int_status, which is treated the same as any status other
        /// than Resync.
        /// </summary>
        private readonly Core.Types.Enums.SyncStatus? _syncStatus;
        private readonly int? _syncCompanyId;
        private readonly int _syncId;

        /// <summary>
        /// Maps the numbered config strings: 1 endpoint, 2 username, 3 client, 4 password, 5 and 6
        /// domain user and domain password, 9 view name, and 10 months to look back. GetData passes
        /// them to IntegrationHelper.Instance in the order username, password, client.
        /// </summary>
        private Invoice(string dsn, EntityFramework.ExternalSyncConfig syncConfig)
        {
            _dsn = dsn;
            if (syncConfig.int_status != null)
            {
                _syncStatus = (Core.Types.Enums.SyncStatus)syncConfig.int_status.Value;
            }
            _syncCompanyId = syncConfig.int_company;
            _syncId = syncConfig.id;
            _aggressoEndpoint = syncConfig.str_parameter1;
            _aggressoUsername = syncConfig.str_parameter2;
            _aggressoClient = syncConfig.str_parameter3;
            _aggressoPassword = syncConfig.str_parameter4;
            _aggressoDomainUser = syncConfig.str_parameter5;
            _aggressoDomainPassword = syncConfig.str_parameter6;
            _aggressoViewName = syncConfig.str_parameter9;

            // A resync ignores the stored time_sync and starts from now, so only the look-back in
            // str_parameter10 decides how far back it reaches. A config that has never synced also
            // starts from now.
            _fetchFrom = _syncStatus == Core.Types.Enums.SyncStatus.Resync ? DateTime.Now : syncConfig.time_sync ?? DateTime.Now;
            // The sign of the look-back is ignored, so 3 and -3 both move the start three months
            // earlier. A non-numeric or empty parameter leaves the start unchanged. A stored
            // MinValue is left as it is, because AddMonths would fall below the earliest date.
            if (_fetchFrom != DateTime.MinValue && int.TryParse(syncConfig.str_parameter10, out int num))
            {
                _fetchFrom = _fetchFrom.AddMonths(Math.Abs(num) * -1);
            }
        }

        /// <summary>
        /// Acts only in Resync status. It deletes the company's imported_invoice rows and clears
        /// time_sync in one save, so the duplicate check in ImportedInvoiceAdapter finds nothing to
        /// skip and the whole window is imported again.
        /// </summary>
        private void Resync()
        {
            if (_syncStatus != Core.Types.Enums.SyncStatus.Resync) return;

            using (var entities = Entities.ConnectToSqlServer(_dsn))
            {
                entities.imported_invoice.RemoveRange(entities.imported_invoice.Where(x => x.int_company == _syncCompanyId));
                var externalSync = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == _syncId);
                externalSync.time_sync = null;
                entities.SaveChanges();
            }
        }

        private IEnumerable<Models.Invoice> GetData()
        {
            var integrationHelper = IntegrationHelper.Instance(_aggressoEndpoint, _aggressoUsername, _aggressoPassword, _aggressoClient, _aggressoDomainUser, _aggressoDomainPassword);

            List<Models.Invoice> invoices = new List<Models.Invoice>();
            // The loop bound is one day after now, and _fetchFrom keeps its time of day, so that
            // time decides whether tomorrow is queried. Example: at 10:00, a start of yesterday
            // 15:00 queries yesterday and today. A start of yesterday 09:00 also queries tomorrow,
            // because tomorrow 09:00 is still before tomorrow 10:00.
            var today = DateTime.Now.AddDays(1);

            while (_fetchFrom < today)
            {
                var searchCriteria = new List<SearchCriteriaProperties>();
                // The time is dropped only for the query text. Equal from and to values ask for a
                // single voucher date.
                var _fetchFromCleanDate = new DateTime(_fetchFrom.Year, _fetchFrom.Month, _fetchFrom.Day);
                Log.Information($"{SYNC_NAME}: Search invoices on {_fetchFromCleanDate:yyyy-MM-dd}");

                searchCriteria.Add(new SearchCriteriaProperties
                {
                    ColumnName = "voucher_date",
                    FromValue = _fetchFromCleanDate.ToString("yyyy-MM-dd"),
                    ToValue = _fetchFromCleanDate.ToString("yyyy-MM-dd"),
                    RestrictionType = "="
                });

                var queryEngineXML = integrationHelper.GetViewDataAsXML(_aggressoViewName, searchCriterias: searchCriteria.ToArray());
                // The prefix check is case-sensitive. Rows from every day are collected in memory
                // before anything is written.
                invoices.AddRange(queryEngineXML.Root.Elements("AgressoQE").ToList().Deserialize<Models.Invoice>().Where(x => x.Description != null && x.Description.StartsWith("Melroro:")));
                _fetchFrom = _fetchFrom.AddDays(1);
            }
            return invoices;
        }

        /// <summary>
        /// Skips rows whose ExtInvRef is not an integer, whose document number is already imported
        /// for this company, or that match no pre-invoice. Empty input returns an empty list
        /// without opening a connection.
        /// </summary>
        private IEnumerable<EntityFramework.imported_invoice> ImportedInvoiceAdapter(IEnumerable<Models.Invoice> invoices)
        {
            if (invoices.Any() == false)
            {
                return new List<EntityFramework.imported_invoice>();
            }

            List<EntityFramework.imported_invoice> models = new List<EntityFramework.imported_invoice>();

            int?[] invoiceDocNos;
            List<EntityFramework.PreInvoice> preInvoices = null;
            using (var entities = Entities.ConnectToSqlServer(_dsn))
            {
                // The company's imported document numbers are read once, so the duplicate test
                // inside the loop runs in memory.
                invoiceDocNos = entities.imported_invoice.Where(x => x.int_company == _syncCompanyId).Select(x => x.int_documentno).ToArray();
                // When the start is MinValue, all pre-invoices are loaded once and searched in
                // memory. Otherwise each row looks up its pre-invoice with its own query.
                if (_fetchFrom == DateTime.MinValue)
                {
                    preInvoices = entities.PreInvoice.ToList();
                }
            }

            foreach (var invoice in invoices)
            {
                if (int.TryParse(invoice.ExtInvRef, out int documentNo))
                {
                    using (var entities = Entities.ConnectToSqlServer(_dsn))
                    {
                        if (invoiceDocNos.Contains(documentNo))
                        {
                            continue;
                        }

                        var preinvoice = preInvoices != null ? preInvoices?.FirstOrDefault(x => x.int_documentno == documentNo) : entities.PreInvoice.FirstOrDefault(x => x.int_documentno == documentNo);

                        if (preinvoice == null)
                        {
                            Log.Information($"{SYNC_NAME}: Could not find pre invoice with document no {invoice.ExtInvRef}");
                            continue;
                        }

                        // dec_sum takes the amount before VAT unless that amount is zero, in which
                        // case it takes the full amount: AmountExVAT 0 with Amount 1250 gives
                        // 1250. A negative Amount gives type "K", and zero or a positive amount
                        // gives "F". Project fields and customer name come from the matched
                        // pre-invoice.
                        var newInvoice = new EntityFramework.imported_invoice
                        {
                            dec_sum = invoice.AmountExVAT == 0 ? invoice.Amount : invoice.AmountExVAT,
                            int_documentno = documentNo,
                            time_invoicedate = invoice.VoucherDate.ToString("yyyy-MM-dd"),
                            int_company = _syncCompanyId,
                            int_canceled = 0,
                            str_invoicetype = invoice.Amount >= 0 ? "F" : "K",
                            dec_total = invoice.Amount,
                            dec_invoice_total = invoice.Amount,
                            int_project0 = preinvoice?.int_project0,
                            int_project1 = preinvoice?.int_project1,
                            int_project2 = preinvoice?.int_project2,
                            str_project = preinvoice?.str_project,
                            str_customername = preinvoice?.str_assigner,
                            str_due_date = null,
                            int_nodelete = null,
                            guid_id = null,
                            time_paid = null
                        };

                        models.Add(newInvoice);
                    }
                }
            }
            return models;
        }

        /// <summary>
        /// Inserts every row with one SaveChanges. The entities were built outside this context, so
        /// each one is marked Added explicitly.
        /// </summary>
        private void ImportInvoices(IEnumerable<EntityFramework.imported_invoice> invoices)
        {
            Log.Information($"{SYNC_NAME}: importing {invoices.Count()}");
            using (var entities = Entities.ConnectToSqlServer(_dsn))
            {
                foreach (var invoice in invoices)
                {
                    entities.Entry(invoice).State = System.Data.Entity.EntityState.Added;
                }
                entities.SaveChanges();
            }
        }

        public static void Run(string dsn, EntityFramework.ExternalSyncConfig syncConfig)
        {
            try
            {
                var invoiceImport = new Invoice(dsn, syncConfig);
                // Resync must delete the old rows before ImportedInvoiceAdapter reads the imported
                // document numbers. Otherwise every re-fetched invoice would be skipped as a
                // duplicate.
                invoiceImport.Resync();
                var invoices = invoiceImport.GetData();
                var importedInvoices = invoiceImport.ImportedInvoiceAdapter(invoices);

                invoiceImport.ImportInvoices(importedInvoices);

                // A run that inserts nothing leaves time_sync where it was. After a resync that
                // imports nothing, time_sync stays cleared, so the next run starts from now minus
                // the look-back.
                if (importedInvoices.Any())
                {
                    using (var entities = Entities.ConnectToSqlServer(dsn))
                    {
                        var theSync = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        theSync.time_sync = DateTime.Now;
                        entities.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // No step here sets time_sync on failure. The exception is logged and its message
                // is written to str_syncerror.
                Log.Error(ex, ex.Message);
                using (var entities = Entities.ConnectToSqlServer(dsn))
                {
                    var theSync = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    theSync.str_syncerror = ex.Message;
                    entities.SaveChanges();
                }
            }
        }
    }
}
