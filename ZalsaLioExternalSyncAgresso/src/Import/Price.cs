/*
 * Mirrors price records from the external view into imported_price for one company, using the same
 * incremental pattern as the other imports. Entries are filtered by Last_update against the stored
 * time_sync. They are compared with the company's existing rows, then inserted or updated in
 * batches. Each new row is stamped with the company and a default price list read from
 * meta_setting. Changed rows are remapped without touching the price list here. time_sync only
 * advances when every added and changed entry fit in one batch. Failures are recorded in
 * str_syncerror on a separate connection.
 */
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    class Price
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities entities = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    #region Initialize-Sync
                    // On a forced sync, all of this company's imported prices are removed and
                    // time_sync is cleared. The RemoveRange is committed by the same SaveChanges,
                    // so the full reload starts from an empty table for the company.
                    if (syncConfig.int_status == (Int32)StatusSync.FORCE)
                    {
                        entities.imported_price.RemoveRange(
                            entities.imported_price.Where(x => x.int_company == syncConfig.int_company));

                        var dbconfig = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        dbconfig.time_sync = null;
                        entities.SaveChanges();

                        syncConfig.time_sync = null;
                    }

                    DateTime dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                    // Captured before extraction; this is the value stored as time_sync when the
                    // run completes, not the time the save finishes.
                    DateTime dtmSyncStart = DateTime.Now;

                    #region Extracting data

                    var xElements = IntegrationHelper.Instance(syncConfig).GetViewDataAsXML(syncConfig.str_parameter5).Root.Elements("AgressoQE").ToList();
                    var entries = xElements.Deserialize<Models.Price>().Where(x => Convert.ToDateTime(x.Last_update) >= dtmFetchFrom).ToList();
                    #endregion Extracting data

                    Boolean modified = false;
                    Boolean exitProperly = false;

                    if(entries.Any())
                    { 
                        
                        // Only this company's rows are compared, so prices of other companies are
                        // never matched, updated or duplicated.
                        List<imported_price> import_prices = entities.imported_price.Where(x => x.int_company == syncConfig.int_company).ToList();
                        // Settings are loaded once here so the lookup inside the add loop reads
                        // from memory for each new price.
                        var meta_setting = entities.meta_setting.ToList();
                        var comparer = Comparer.CompareList(import_prices, entries);
                        modified = true;

                        #region Add
                        // exitProperly is true only if fewer than BATCH entries were added. At
                        // BATCH or more, the surplus is left for a later run that reuses the same
                        // fetch point.
                        exitProperly = comparer.Added.Count < GlobalSettings.BATCH;
                        foreach (var entry in comparer.Added.Take(GlobalSettings.BATCH))
                        {
                            var imported_price = Mapping.MapToDbObject(new imported_price(), entry);

                            imported_price.int_company = syncConfig.int_company;
                            // Falls back to an empty string when customer_default_pricelist is not
                            // set.
                            imported_price.str_pricelist = EntityFramework.Common.MetaSetting.GetSetting(meta_setting, "customer_default_pricelist", string.Empty);

                            entities.imported_price.Add(imported_price);
                        }
                        #endregion Add

                        #region Change
                        // Both lists must be under the limit; one overflowing list is enough to
                        // hold time_sync back.
                        exitProperly = exitProperly && comparer.Changes.Count < GlobalSettings.BATCH;
                        foreach (var change in comparer.Changes.Take(GlobalSettings.BATCH))
                        {
                            Mapping.MapToDbObject(change.DbObject, change.Model);
                        }
                        #endregion Change

                        entities.SaveChanges();
                    }

                    // modified is set only when entries existed, so runs with nothing new never
                    // move time_sync.
                    if(modified && exitProperly)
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
                    // A new context is used so the failed context's unsaved changes are not
                    // committed with the error text.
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
