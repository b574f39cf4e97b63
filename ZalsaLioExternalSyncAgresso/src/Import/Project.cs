/*
 * Imports project rows from an Agresso view into imported_project for one company, with the same
 * forced-reset, time_sync filter, compare and batch flow as the customer import. Added rows are
 * mapped and stamped with the company and creation time. Changed rows are mapped straight onto
 * their tracked stored rows. Nothing is validated. A non-empty filtered fetch counts as progress,
 * so time_sync moves to the run start whenever both lists fit within one batch. Exceptions are not
 * logged; only their message is stored in str_syncerror.
 */
using Newtonsoft.Json;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Comparing;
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
    public class Project
    {
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities agressoData = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    // A forced sync removes the company's imported_project rows and clears
                    // time_sync, both stored and in memory, so every fetched row passes the
                    // filter.
                    if (syncConfig.int_status == (int)StatusSync.FORCE)
                    {
                        // full sync. delete and start from beginning
                        agressoData.imported_project.RemoveRange(agressoData.imported_project.Where(x => x.int_company == syncConfig.int_company));
                        agressoData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = null;
                        agressoData.SaveChanges();
                        syncConfig.time_sync = null;
                    }

                    // With no previous sync the cutoff is DateTime.MinValue and nothing is
                    // filtered out.
                    DateTime dtmFetchFrom = syncConfig.time_sync ?? DateTime.MinValue;
                    // Recorded before the writes and stored as the next cutoff only when the run
                    // completes within one batch.
                    DateTime dtmSyncStart = DateTime.Now;


                    bool managedToSyncSomething = false;
                    bool allSynced = false;

                    // Fetching, deserializing and filtering are chained and then materialized, so
                    // Any and the comparer do not enumerate the XML again.
                    List<ZalsaLio.ExternalSync.Agresso.Import.Models.Project> xmlDataImport = IntegrationHelper.Instance(syncConfig)
                                    .GetViewDataAsXML(syncConfig.str_parameter5) // this queries Agresso
                                    .Root.Elements("AgressoQE") // ZalsaLio.ExternalSync.Agresso.Import.Models.Project classe are tagged with xmlRoot AgressoQE
                                    .ToList() // if you don't use the ToList method, it'll remain an IEnumerable<XElement>, meaning it won't use the Root xml when deserializing
                                    .Deserialize<ZalsaLio.ExternalSync.Agresso.Import.Models.Project>()
                                    .Where(x => Convert.ToDateTime(x.Last_update) >= dtmFetchFrom)
                                    .ToList();

                    if (xmlDataImport.Any())
                    {
                        /* save added projects */
                        CompareResult<imported_project, ZalsaLio.ExternalSync.Agresso.Import.Models.Project> projectCompareResult = Comparer.CompareList<imported_project, ZalsaLio.ExternalSync.Agresso.Import.Models.Project>(
                            agressoData.imported_project.Where(x => x.int_company == syncConfig.int_company).ToList(),
                            xmlDataImport);

                        // Set before the comparison, so a fetch whose rows all match stored ones
                        // still counts as synced and lets time_sync advance.
                        managedToSyncSomething = true;

                        // If exactly BATCH rows were added, Count < BATCH is false, so time_sync
                        // waits for a later run even though every row was taken.
                        allSynced = projectCompareResult.Added.Count < GlobalSettings.BATCH; // we sync only 100 at a time allthough on next sync time its the same

                        foreach (ZalsaLio.ExternalSync.Agresso.Import.Models.Project newProject in projectCompareResult.Added.Take(GlobalSettings.BATCH))
                        {
                            imported_project importedProject = Mapping.MapToDbObject<imported_project>(new imported_project(), newProject);
                            importedProject.int_company = syncConfig.int_company;
                            importedProject.time_created = DateTime.Now;
                            importedProject.time_modified = DateTime.Now;
                            agressoData.imported_project.Add(importedProject);
                        }

                        /* update existing projects */
                        allSynced = allSynced && projectCompareResult.Changes.Count < GlobalSettings.BATCH; // we sync only 100 at a time allthough on next sync time its the same
                        // Each change is mapped directly onto the tracked stored row, so the
                        // SaveChanges below persists it.
                        foreach (CompareChange<imported_project, ZalsaLio.ExternalSync.Agresso.Import.Models.Project> projectChange in projectCompareResult.Changes.Take(GlobalSettings.BATCH))
                        {
                            Mapping.MapToDbObject<imported_project>(projectChange.DbObject, projectChange.Model);
                            projectChange.DbObject.time_modified = DateTime.Now;
                        }

                        // One SaveChanges writes the added and the changed projects together.
                        agressoData.SaveChanges();
                    }

                    if (managedToSyncSomething && allSynced)
                    {
                        // Uses the start time captured before the writes, not the finish time.
                        agressoData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).time_sync = dtmSyncStart;
                        agressoData.SaveChanges();
                    }

                    // Releases the imported list and forces a garbage collection before returning.
                    xmlDataImport = null;
                    GC.Collect();

                }
                catch (Exception ex)
                {
                    // A fresh context keeps agressoData's failed pending changes out of the save
                    // that stores the error message.
                    using (Entities errorData = Entities.ConnectToSqlServer(dsn))
                    {
                        errorData.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id).str_syncerror = ex.Message;
                        errorData.SaveChanges();
                    }
                }
            }
        }
    }
}
