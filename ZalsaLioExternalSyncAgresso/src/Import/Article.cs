/*
 * Loads article records from the external view as XML, keeps those updated since the last recorded
 * sync, and mirrors them into imported_article for one company. Run optionally wipes the company's
 * rows on a forced sync. It then compares the stored rows with the fetched entries, inserts new
 * ones and updates changed ones up to a batch limit each, and saves. The stored time_sync only
 * moves forward when both lists fit inside the batch. Any exception is written to str_syncerror.
 */
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using System;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    class Article
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities entities = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    #region Initialize-Sync
                    // A forced sync deletes all of this company's imported articles and clears
                    // time_sync both in the database and in the passed config. The fetch below
                    // then starts from DateTime.MinValue and reloads everything.
                    if (syncConfig.int_status == (Int32)StatusSync.FORCE)
                    {
                        entities.imported_article.RemoveRange(
                            entities.imported_article.Where(x => x.int_company == syncConfig.int_company));

                        var dbconfig = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        dbconfig.time_sync = null;
                        entities.SaveChanges();

                        syncConfig.time_sync = null;
                    }

                    DateTime dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                    // Taken before the fetch, so a record updated while the view is being read
                    // still passes the >= filter on the next run.
                    DateTime dtmSyncStart = DateTime.Now;

                    #region Extracting data

                    var xElements = IntegrationHelper.Instance(syncConfig).GetViewDataAsXML(syncConfig.str_parameter5).Root.Elements("AgressoQE").ToList();
                    // Last_update is parsed with Convert.ToDateTime, and >= keeps records stamped
                    // exactly at the previous sync start.
                    var entries = xElements.Deserialize<Models.Article>().Where(x => Convert.ToDateTime(x.Last_update) >= dtmFetchFrom).ToList();

                    #endregion Extracting data

                    Boolean modified = false;
                    Boolean exitProperly = false;

                    if (entries.Any())
                    {
                        var comparer = Comparer.CompareList(entities.imported_article.Where(x => x.int_company == syncConfig.int_company).ToList(), entries);
                        modified = true;

                        #region Add
                        // Suppose BATCH were 100 and there were 250 new entries. Only the first
                        // 100 are inserted and exitProperly is false, so time_sync stays put. The
                        // next run fetches the same window and sees the remaining 150 as added.
                        exitProperly = comparer.Added.Count < GlobalSettings.BATCH;
                        foreach (var entry in comparer.Added.Take(GlobalSettings.BATCH))
                        {
                            var imported_article = Mapping.MapToDbObject(new EntityFramework.ImportedArticle(), entry);
                            imported_article.int_company = syncConfig.int_company;
                            entities.imported_article.Add(imported_article);
                        }
                        #endregion Add

                        #region Change
                        exitProperly = exitProperly && comparer.Changes.Count < GlobalSettings.BATCH;
                        foreach (var change in comparer.Changes.Take(GlobalSettings.BATCH))
                        {
                            Mapping.MapToDbObject(change.DbObject, change.Model);
                        }
                        #endregion Change

                        entities.SaveChanges();
                    }

                    // Skipped when nothing was fetched, so an empty result leaves time_sync
                    // unchanged.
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
                    // A fresh context keeps the failed context's pending changes from being saved
                    // along with the error message.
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
