/*
 * Imports the Upsales product list into imported_article rows for one company, in bounded batches
 * per run. Run pages through the products endpoint via IntegrationHelper and compares the result
 * with the stored rows. It inserts at most GlobalSettings.BATCH new rows and updates at most BATCH
 * changed rows, then saves. The config row's time_sync is stamped only when something was imported
 * and neither list reached BATCH, so repeated runs work through a larger backlog. Any exception is
 * written to the config's str_syncerror and does not propagate.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Upsales.Import {
    public class Article {
        /// <summary>
        /// dsn opens the Entities context. syncConfig supplies the company, the API credentials
        /// (through IntegrationHelper.Instance) and the config row id that time_sync and
        /// str_syncerror are written to.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig) {
            using (var entities = Entities.ConnectToSqlServer(dsn)) {
                try {
                    #region Nullstill hvis man skal synke alt pånytt...

                    // When the status equals Status.ACTIVE, every imported article for the company
                    // is deleted and time_sync is cleared on both the stored row and the passed
                    // object, so the comparison below treats each product as new.
                    if (syncConfig.int_status == (int)ZalsaLio.EntityFramework.Status.ACTIVE) {
                        entities.imported_article.RemoveRange(entities.imported_article.Where(x => x.int_company == syncConfig.int_company));
                        var saveConfig = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        saveConfig.time_sync = null;
                        entities.SaveChanges();
                        syncConfig.time_sync = null;
                    }

                    #endregion
                    var hasImportedAny = false;
                    var moreToImport = false;

                    var filter = new NameValueCollection();
                    filter.Add("active", "1");

                    // The API answers a page at a time: each request with active=1 starts after the
                    // products fetched so far, until the total is reached.
                    var data = new List<Models.Product>();
                    while (true) {
                        // Example: with total 250 and pages of 100 from the API, the offsets go 0,
                        // 100, 200, and the loop stops once 250 products are held.
                        filter["offset"] = data.Count.ToString();
                        var response = IntegrationHelper.Instance(syncConfig).GetJson<Models.Response.Product.ProductList>(IntegrationHelper.API_PRODUCT, filter);
                        data.AddRange(response.data);
                        // An empty page ends the loop even if total has not been reached.
                        if (response.data.Count == 0 || data.Count >= response.metadata.total) {
                            break;
                        }
                    }
                    if (data.Any()) {
                        // Added holds products with no stored match and is inserted as new rows;
                        // each Changes entry pairs an existing DbObject with its fetched Model.
                        var changes = Comparer.CompareList(entities.imported_article.Where(x => x.int_company == syncConfig.int_company).ToList(), data);
                        hasImportedAny = changes.Added.Any() || changes.Changes.Any();
                        // Example: 100 added gives moreToImport true, because the test is >= 100,
                        // and time_sync stays unset; 99 added with 10 changed gives false.
                        moreToImport = changes.Added.Count >= GlobalSettings.BATCH;

                        foreach (var p in changes.Added.Take(GlobalSettings.BATCH)) {
                            var article = Mapping.MapToDbObject(new ImportedArticle(), p);
                            // int_company is set after mapping, because the company filters above
                            // and in later runs rely on it.
                            article.int_company = syncConfig.int_company;
                            entities.imported_article.Add(article);
                        }

                        moreToImport = moreToImport || changes.Changes.Count >= GlobalSettings.BATCH;

                        foreach (var p in changes.Changes.Take(GlobalSettings.BATCH)) {
                            // Updates land on the tracked DbObject in place, so the single
                            // SaveChanges below writes both the inserts and the updates.
                            Mapping.MapToDbObject(p.DbObject, p.Model);
                        }

                        entities.SaveChanges();
                    }

                    // An empty fetch, or a run with no differences, leaves time_sync as it was.
                    if (hasImportedAny && moreToImport == false) {
                        // vi er ferdige med å sjekke for nye. Oppdater sync tid
                        entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = DateTime.Now;
                        entities.SaveChanges();
                    }
                }
                catch (Exception ex) {
                    // Only the message is stored and the exception is not rethrown, so Run returns
                    // normally to its caller.
                    entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                    entities.SaveChanges();
                }
            }
        }
    }
}
