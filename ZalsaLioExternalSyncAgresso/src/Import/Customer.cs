/*
 * Imports customer rows from an Agresso view into imported_customer for one company, taking only
 * rows whose Last_update is at or after the stored time_sync. The rows arrive as XML, are
 * deserialized, and are compared with the company's stored rows. Up to GlobalSettings.BATCH added
 * rows and up to BATCH changed rows are written, and only rows that pass Validate are written.
 * time_sync moves to this run's start time only when something was saved and both lists fit inside
 * one batch. Otherwise the next run fetches again from the same point. Any exception is logged and
 * its message is stored in str_syncerror through a fresh context.
 */
using Newtonsoft.Json;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class Customer
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities agressoData = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    // A forced sync deletes every imported_customer row of the company and clears
                    // time_sync, both stored and in memory, so the fetch below keeps every row.
                    if (syncConfig.int_status == (int)StatusSync.FORCE)
                    {
                        // full sync. delete and start from beginning
                        agressoData.imported_customer.RemoveRange(agressoData.imported_customer.Where(x => x.int_company == syncConfig.int_company));
                        agressoData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = null;
                        agressoData.SaveChanges();
                        syncConfig.time_sync = null;
                    }

                    // A null time_sync becomes DateTime.MinValue, so the Last_update filter keeps
                    // every fetched row.
                    DateTime dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                    // Taken before the comparison and saves; this value, not the finish time,
                    // becomes the next time_sync.
                    DateTime dtmSyncStart = DateTime.Now;

                    bool managedToSyncSomething = false;
                    bool allSynced = false;

                    IEnumerable<ZalsaLio.ExternalSync.Agresso.Import.Models.Customer> xmlDataImport = IntegrationHelper.Instance(syncConfig)
                                    .GetViewDataAsXML(syncConfig.str_parameter5) // this queries Agresso
                                    .Root.Elements("AgressoQE") // ZalsaLio.ExternalSync.Agresso.Import.Models.Customer classe are tagged with xmlRoot AgressoQE
                                    .ToList() // if you don't use the ToList method, it'll remain an IEnumerable<XElement>, meaning it won't use the Root xml when deserializing
                                    .Deserialize<ZalsaLio.ExternalSync.Agresso.Import.Models.Customer>();

                    // The comparison uses >=, so a row stamped exactly at the previous run's start
                    // is fetched again.
                    xmlDataImport = xmlDataImport
                        .Where(x => Convert.ToDateTime(x.Last_update) >= dtmFetchFrom)
                        .ToList();

                    if (xmlDataImport.Any())
                    {
                        // Settings are read once so the pricelist lookup inside the loop does not
                        // query the database for each customer.
                        List<meta_setting> settings = agressoData.meta_setting.ToList();

                        /* save added customers */
                        CompareResult<ImportedCustomer, ZalsaLio.ExternalSync.Agresso.Import.Models.Customer> customerCompareResult = Comparer.CompareList<ImportedCustomer, ZalsaLio.ExternalSync.Agresso.Import.Models.Customer>(
                            agressoData.imported_customer.Where(x => x.int_company == syncConfig.int_company).ToList(),
                            xmlDataImport);

                        // If BATCH is N and Added holds exactly N rows, all N are taken below, yet
                        // N < N is false, so allSynced stays false and time_sync is not advanced.
                        allSynced = customerCompareResult.Added.Count < GlobalSettings.BATCH; // we sync only 100 at a time allthough on next sync time its the same

                        foreach (ZalsaLio.ExternalSync.Agresso.Import.Models.Customer newCustomer in customerCompareResult.Added.Take(GlobalSettings.BATCH))
                        {
                            // Mapped into a new object so Validate can check it before anything is
                            // attached to the context; a row that fails is skipped and only
                            // logged.
                            ImportedCustomer importedCustomer = Mapping.MapToDbObject<ImportedCustomer>(new ImportedCustomer(), newCustomer);
                            if (Validate(importedCustomer))
                            {
                                importedCustomer.int_company = syncConfig.int_company;
                                importedCustomer.time_created = DateTime.Now;
                                importedCustomer.time_modified = DateTime.Now;
                                // Uses the meta_setting "customer_default_pricelist", or an empty
                                // string when it is absent.
                                importedCustomer.str_pricelist = MetaSetting.GetSetting(settings, "customer_default_pricelist", string.Empty);
                                agressoData.imported_customer.Add(importedCustomer);

                                managedToSyncSomething = true;
                            }
                        }

                        /* update existing customers */
                        allSynced = allSynced && customerCompareResult.Changes.Count < GlobalSettings.BATCH; // we sync only 100 at a time allthough on next sync time its the same
                        // A change that passes Validate is mapped onto the tracked stored row, so
                        // the SaveChanges call below writes it. time_modified is stamped only when
                        // Validate passes.
                        foreach (CompareChange<ImportedCustomer, ZalsaLio.ExternalSync.Agresso.Import.Models.Customer> customerChange in customerCompareResult.Changes.Take(GlobalSettings.BATCH))
                        {
                            // Validation runs on a throwaway copy, so the tracked DbObject is left
                            // untouched when the incoming data fails.
                            if (Validate(Mapping.MapToDbObject<ImportedCustomer>(new ImportedCustomer(), customerChange.Model)))
                            {
                                Mapping.MapToDbObject<ImportedCustomer>(customerChange.DbObject, customerChange.Model);
                                customerChange.DbObject.time_modified = DateTime.Now;
                                managedToSyncSomething = true;
                            }
                        }

                        // One SaveChanges writes both the added rows and the updated rows.
                        agressoData.SaveChanges();
                    }

                    // This needs at least one saved row. If every added and changed row failed
                    // Validate, time_sync stays put.
                    if (managedToSyncSomething && allSynced)
                    {
                        ExternalSyncConfig dbConfig = agressoData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        if (dbConfig != null)
                        {
                            dbConfig.time_sync = dtmSyncStart;
                        }
                        agressoData.SaveChanges();
                    }

                    // Drops the deserialized list and forces a collection to release it before
                    // returning.
                    xmlDataImport = null;
                    GC.Collect();

                }
                catch (Exception ex)
                {
                    Log.Error(ex, ex.Message);
                    // A separate context is used so the failed pending changes in agressoData are
                    // not saved along with the error text.
                    using (Entities errorData = Entities.ConnectToSqlServer(dsn))
                    {
                        errorData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                        errorData.SaveChanges();
                    }
                }
            }
        }

        /// <summary>
        /// Rejects a customer whose invoice address or assigner is longer than 50 characters. The
        /// checks run in that order and only the first failure is logged. For example, a
        /// 51-character str_invoice_address1 returns false without checking str_assigner.
        /// </summary>
        private static bool Validate(ImportedCustomer importedCustomer)
        {
            if (importedCustomer.str_invoice_address1.Length > 50)
            {
                Log.Error($"ImportedCustomer.str_invoice_address1 extends maximum length of 50 chars: {importedCustomer.str_invoice_address1}"); return false;
            }

            if (importedCustomer.str_assigner.Length > 50)
            {
                Log.Error($"ImportedCustomer.str_assigner extends maximum length of 50 chars: {importedCustomer.str_assigner}"); return false;
            }

            return true;
        }
    }
}
