/*
 * Gives Agresso document numbers to pre-invoices that have none and queues their work orders for
 * export. It queries the view named in str_parameter5 for descriptions matching Melroro:*, keeps
 * those that start with Melroro: in any case, and pairs each numberless pre-invoice with the row
 * described as Melroro: plus its id. Each paired pre-invoice is saved together with one queued
 * ExternalSync insert per linked workorderview row. One context serves the whole run, including
 * the error write in the catch block.
 */
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Connected_Services.QueryEngineService;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class SyncId
    {
        public static void Run(string dsn, EntityFramework.ExternalSyncConfig syncConfig)
        {
            using (var entities = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    // The helper is built from the config itself, and the view name comes from
                    // str_parameter5.
                    var integrationHelper = IntegrationHelper.Instance(syncConfig);
                    var xml = integrationHelper.GetViewDataAsXML(syncConfig.str_parameter5, new[] { new SearchCriteriaProperties
                    {
                        ColumnName = "Description",
                        FromValue = "Melroro:*",
                        RestrictionType = "="
                    } });

                    var ids = xml.Root.Elements("AgressoQE").ToList().Deserialize<Models.SyncId>();
                    var updated = false;

                    // This filter ignores case, but the per-pre-invoice match below does not. A
                    // row described as MELRORO:42 passes here and still matches no pre-invoice.
                    ids = ids.Where(x => x.Description != null && x.Description.StartsWith("Melroro:", StringComparison.OrdinalIgnoreCase)).ToList();
                    // Null when no salesman has the username system. The result is stamped on
                    // every queued task.
                    var salesmanId = entities.salesman.FirstOrDefault(x => x.str_username == "system")?.id;

                    // Both 0 and null count as having no document number. ToList loads the
                    // candidates before the loop changes and saves them.
                    foreach (var preinvoice in entities.PreInvoice.Where(x => x.int_documentno == 0 || x.int_documentno == null).ToList())
                    {
                        // The match is exact and case-sensitive, e.g. pre-invoice 42 needs the
                        // description "Melroro:42".
                        var ext_inv_ref = ids.FirstOrDefault(x => x.Description == $"Melroro:{preinvoice.id}");
                        // A matched row whose Ext_inv_ref is not an integer is skipped, so the
                        // pre-invoice stays a candidate for later runs.
                        if (ext_inv_ref != null && int.TryParse(ext_inv_ref.Ext_inv_ref, out int parsedExtRefId))
                        {
                            preinvoice.int_documentno = parsedExtRefId;
                            preinvoice.time_modified = DateTime.Now;

                            entities.Entry(preinvoice).State = System.Data.Entity.EntityState.Modified;

                            // Each linked work-order row becomes one queued insert of object type
                            // Workorder. That type is one of those the Export branch in
                            // SyncHandler passes to CheckForSync.
                            foreach (var model in entities.workorderview.Where(x => x.int_preinvoice == preinvoice.id).ToList())
                            {
                                var builder = new StringBuilder();
                                // Each child element of the serialised row becomes one line of the
                                // payload.
                                foreach (var line in model.ToXml().Root.Elements().ToList())
                                {
                                    // Null properties lose their xsi:nil attribute pair, so <x
                                    // xsi:nil="true" xmlns:xsi="..." /> becomes <x/>.
                                    string lineString = line.ToString().Replace(" xsi:nil=\"true\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" ", string.Empty);
                                    if (lineString.EndsWith("/>"))
                                    {
                                        // Dropping the last two characters keeps <x, and the
                                        // characters from 1 to length minus 3 give the name x, so
                                        // <x/> becomes <x></x>.
                                        lineString = lineString.Substring(0, lineString.Length - 2) + "></" + lineString.Substring(1, lineString.Length - 3) + ">";
                                    }
                                    builder.AppendLine(lineString);
                                }

                                var workorder = new EntityFramework.ExternalSync
                                {
                                    int_company = model.int_company,
                                    int_objecttype = (int)Core.Types.Enums.ExternalSyncObjectType.Workorder,
                                    int_task = (int)Core.Types.Enums.ExternalSyncTask.Insert,
                                    str_data = builder.ToString(),
                                    time_created = DateTime.Now,
                                    str_updateid = null,
                                    int_salesman = salesmanId,
                                    WriteBackId = model.id.ToString(),
                                    int_noretry = 0,
                                    int_attempts = 0
                                };
                                entities.Entry(workorder).State = System.Data.Entity.EntityState.Added;
                            }
                            // Saved together with its queued work orders. If queuing fails, the
                            // pre-invoice keeps no number and the next run picks it up again.
                            entities.SaveChanges();
                            // Set only after a successful save, so time_sync moves forward only
                            // when at least one pre-invoice received a number.
                            updated = true;
                        }
                    }

                    if (updated)
                    {
                        var theSync = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        theSync.time_sync = DateTime.Now;
                        entities.SaveChanges();
                    }
                }
                catch (Exception ex)
                {
                    Log.Error(ex, ex.Message);
                    // Pending changes are detached first. Otherwise the error save would try the
                    // failed pre-invoice and work-order rows again. Pre-invoices saved in earlier
                    // iterations stay saved.
                    foreach (var entry in entities.ChangeTracker.Entries().Where(e => e.State != System.Data.Entity.EntityState.Unchanged).ToList())
                    {
                        entry.State = System.Data.Entity.EntityState.Detached;
                    }
                    var theSync = entities.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    theSync.str_syncerror = ex.Message;
                    entities.SaveChanges();
                }
            }
        }
    }
}
