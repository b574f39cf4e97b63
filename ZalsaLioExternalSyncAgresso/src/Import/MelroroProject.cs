/*
 * Creates local projects for Agresso dimension values that have no project yet, filling in
 * company, manager, office and fallback customer from the sync configuration. Run loads the
 * existing projects, fetches the export XML and has the comparer match rows on project code. Each
 * new code that splits into a two-digit number and a numeric rest is saved, with invoice details
 * copied from a matching imported customer. On success time_sync is stamped. On any exception,
 * pending inserts are detached and the message is stored in str_syncerror.
 */
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Agresso;
using ZalsaLio.ExternalSync.Agresso.Import.Models;
using Serilog;
using System;
using System.Collections.Generic;
using System.Data.Entity.Migrations.Model;
using System.Globalization;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso.Import
{
    public class MelroroProject
    {
        /// <summary>
        /// Errors do not propagate to the caller: any exception is caught below and written to the
        /// sync config row.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig)
        {
            using (Entities db = Entities.ConnectToSqlServer(dsn))
            {
                try
                {
                    var setting = db.meta_setting.ToList();
                    var projectList = db.project.ToList();
                    // Loaded once so the pricelist lookup inside the loop does not query the
                    // database for each project.
                    var projectSetting = db.meta_setting.ToList();

                    // The XML comes from IntegrationHelper using str_parameter5 from the config,
                    // and its root holds one AgressoQE element per row.
                    var files = IntegrationHelper.Instance(syncConfig).GetViewDataAsXML(syncConfig.str_parameter5);

                    var agressoProjects = files.Root.Elements("AgressoQE").ToList().Deserialize<Models.Project>();

                    // Projects are matched on the project code alone and are only ever created.
                    // Existing projects are not updated by this import.
                    CompareResult<project, Models.Project> projectResult = Comparer.CompareList(projectList, agressoProjects.ToList(), new List<PropertyMap>()
                    {
                        new PropertyMap()
                        {
                            DbObjectProperty = "str_project",
                            ExternalObjectPropery = "Dim_value",
                            IsIdentity = true
                        }
                    });

                    foreach (Models.Project model in projectResult.Added)
                    {
                        int projectPart1, projectPart2;
                        // The first two characters and the rest must each parse as an int, so
                        // "12345" gives 12 and 345. A code such as "1A345" or "12" is skipped
                        // without a project or an error.
                        if (model.Dim_value == null || model.Dim_value.Length < 3
                            || !int.TryParse(model.Dim_value.Substring(0, 2), out projectPart1)
                            || !int.TryParse(model.Dim_value.Substring(2), out projectPart2))
                        {
                            continue;
                        }

                        // int_project0 is the last two digits of the current year. time_start is
                        // set only when Period_from has six characters; these are read as year and
                        // month, giving the first day of that month. A non-numeric str_parameter9
                        // or str_parameter6 throws, which ends the run through the catch block.
                        var newProject = new project()
                        {
                            str_project = model.Dim_value,
                            int_project0 = Convert.ToInt32(DateTime.Now.ToString("yy")),
                            int_project1 = projectPart1,
                            int_project2 = projectPart2,
                            int_company = syncConfig.int_company,
                            int_status = 1,
                            time_start = model.Period_from.Length == 6 ? DateTime.ParseExact(model.Period_from, "yyyyMM", CultureInfo.InvariantCulture) : (DateTime?)null,
                            str_workingsite = model.Description,
                            int_manager = !string.IsNullOrEmpty(syncConfig.str_parameter9) ? Convert.ToInt32(syncConfig.str_parameter9) : (int?)null,
                            int_office = !string.IsNullOrEmpty(syncConfig.str_parameter6) ? Convert.ToInt32(syncConfig.str_parameter6) : (int?)null,
                            str_no = string.IsNullOrEmpty(model.Customer) ? syncConfig.str_parameter10 : model.Customer,
                            str_pricelist = MetaSetting.GetSetting(projectSetting, "customer_default_pricelist", string.Empty),
                            time_created = DateTime.Now,
                            time_modified = DateTime.Now
                        };

                        // Invoice details are copied only from an imported customer of the same
                        // company. Without a match the project keeps empty invoice fields.
                        if (!string.IsNullOrEmpty(newProject.str_no))
                        {
                            // This runs one query per project. A match needs both the customer
                            // number and the company, so the same number under another company is
                            // ignored.
                            var importedCustomer = db.imported_customer.FirstOrDefault(x => x.str_no == newProject.str_no && x.int_company == syncConfig.int_company);

                            if (importedCustomer != null)
                            {
                                newProject.str_corporateno = importedCustomer.str_corporateno;
                                newProject.str_assigner = importedCustomer.str_assigner;
                                newProject.str_invoice_address1 = importedCustomer.str_invoice_address1;
                                newProject.str_invoice_address2 = importedCustomer.str_invoice_address2;
                                newProject.str_invoice_city = importedCustomer.str_invoice_city;
                                newProject.str_invoice_email = importedCustomer.str_invoice_email;
                                newProject.str_invoice_fax = importedCustomer.str_invoice_fax;
                                newProject.str_invoice_mobile = importedCustomer.str_invoice_mobile;
                                newProject.str_invoice_name = importedCustomer.str_invoice_name;
                                newProject.str_invoice_phone = importedCustomer.str_invoice_phone;
                                newProject.str_invoice_postcode = importedCustomer.str_invoice_postcode;
                            }
                        }

                        // Marking the entry Added queues the insert, and the SaveChanges just
                        // below writes it.
                        db.Entry(newProject).State = System.Data.Entity.EntityState.Added;
                        // Each project is saved on its own, so projects created before a later
                        // failure remain.
                        db.SaveChanges();
                    }

                    // time_sync is stamped only when at least one project was added.
                    if (!projectResult.Added.Any())
                    {
                        // Added is the comparer's list, so codes skipped by the check above still
                        // count here.
                        return;
                    }

                    var syncConfigCurrent = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    // The config is reloaded through this context rather than taken from the
                    // passed-in syncConfig, so the change is tracked and saved.
                    syncConfigCurrent.time_sync = DateTime.Now;
                    db.SaveChanges();
                }
                catch (Exception ex)
                {
                    // Entries still marked Added, such as the project whose save failed, are
                    // detached. The SaveChanges below then does not try to insert them again and
                    // writes only the error.
                    foreach (var entry in db.ChangeTracker.Entries().Where(e => e.State == System.Data.Entity.EntityState.Added).ToList())
                    {
                        entry.State = System.Data.Entity.EntityState.Detached;
                    }

                    var syncConfigCurrent = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                    // Only the exception message is stored, and time_sync keeps its previous
                    // value.
                    syncConfigCurrent.str_syncerror = ex.Message;
                    db.SaveChanges();
                }
            }
        }
    }
}
