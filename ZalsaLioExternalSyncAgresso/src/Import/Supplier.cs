/*
 * Imports supplier records from the external view into imported_supplier for one company. Only
 * entries whose Last_update is not before the stored time_sync are considered. A comparer splits
 * them into added and changed sets, each capped at a batch size. New suppliers get creation and
 * modification times. Any new supplier whose mailing address, name or email exceeds a length limit
 * is logged and skipped instead of inserted. Changed suppliers are remapped and restamped.
 * time_sync advances to the run's start time only when neither set overflowed the batch. Errors
 * are logged and stored in str_syncerror.
 */
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class Supplier
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities entities = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    #region Initialize-Sync

                    // Forced sync removes all of this company's imported suppliers and clears
                    // time_sync in the database and in syncConfig, making dtmFetchFrom fall back
                    // to DateTime.MinValue.
                    if (syncConfig.int_status == (Int32)StatusSync.FORCE)
                    {
                        entities.imported_supplier.RemoveRange(
                            entities.imported_supplier.Where(x => x.int_company == syncConfig.int_company));
                        
                        var dbconfig = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        dbconfig.time_sync = null;
                        entities.SaveChanges();

                        syncConfig.time_sync = null;
                    }

                    DateTime dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                    DateTime dtmSyncStart = DateTime.Now;

                    #region Extracting data

                    var xElements = IntegrationHelper.Instance(syncConfig).GetViewDataAsXML(syncConfig.str_parameter5).Root.Elements("AgressoQE").ToList();
                    // Convert.ToDateTime parses Last_update; entries stamped exactly at
                    // dtmFetchFrom are kept.
                    var entries = xElements.Deserialize<Models.Supplier>().Where(x => Convert.ToDateTime(x.Last_update) >= dtmFetchFrom).ToList();

                    #endregion Extracting data

                    Boolean modified = false;
					Boolean exitProperly = false;

                    if (entries.Any())
                    {
                        var comparer = Comparer.CompareList(entities.imported_supplier.Where(x => x.int_company == syncConfig.int_company).ToList(), entries);
                        modified = true;

                        #region Add

                        // Counted on all added entries, including those rejected by the length
                        // checks below. For example, if BATCH were 100, 99 new entries still count
                        // as a complete batch even if some were skipped.
                        exitProperly = comparer.Added.Count < GlobalSettings.BATCH;
						foreach (var entry in comparer.Added.Take(GlobalSettings.BATCH))
                        {
                            var imported_supplier = Mapping.MapToDbObject(new imported_supplier(), entry);

                            imported_supplier.int_company = syncConfig.int_company;
                            imported_supplier.time_created = DateTime.Now;
                            imported_supplier.time_modified = DateTime.Now;

							// Checks run in order and stop at the first failure: address over 35,
							// name over 50, email over 70 characters. A supplier breaking any one
							// is logged and not added; only the first broken limit is reported.
							if(imported_supplier.str_mailing_address.Length > 35) 
							{
								Log.Information("Adressen är för lång: " + imported_supplier.str_mailing_address);
							} 
							else if (imported_supplier.str_name.Length > 50) 
							{
								Log.Information("Namnet är för lång: " + imported_supplier.str_name);
							} 
							else if (imported_supplier.str_email.Length > 70) 
							{
								Log.Information("E-posten är för lång: " + imported_supplier.str_email);
							} 
							else 
							{
								entities.imported_supplier.Add(imported_supplier);
							}
						}
                        #endregion Add

                        #region Change

                        // Either list reaching BATCH keeps time_sync unchanged, so the next run
                        // refetches the same window and continues with what was left.
                        exitProperly = exitProperly && comparer.Changes.Count < GlobalSettings.BATCH;
                        foreach (var change in comparer.Changes.Take(GlobalSettings.BATCH))
                        {
                            Mapping.MapToDbObject(change.DbObject, change.Model);
                            // Set after mapping so the fetched model cannot overwrite the
                            // modification time.
                            change.DbObject.time_modified = DateTime.Now;
                        }
                        #endregion Change

                        entities.SaveChanges();
                    }

                    // No entries means modified stays false, so time_sync is not advanced on an
                    // empty fetch.
                    if (modified && exitProperly)
                    {
                        var dbconfig = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        dbconfig.time_sync = dtmSyncStart;
                        entities.SaveChanges();
                    }
                    entries = null;
                    GC.Collect();

                    #endregion Initialize-Sync
                }
                catch (Exception e)
                {
                    // Logged with the exception before the message is stored, since only e.Message
                    // reaches str_syncerror.
                    Log.Error(e, e.Message);
                    // A separate context keeps the failed context's pending changes from being
                    // saved with the error.
                    using (Entities errorEntities = Entities.ConnectToSqlServer(dsn))
                    {
                        var dbconfig = errorEntities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        dbconfig.str_syncerror = e.Message;
                        errorEntities.SaveChanges();
                    }
                }
            }
        }
    }
}
