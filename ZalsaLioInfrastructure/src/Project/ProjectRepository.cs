/*
 * Reads and writes the project table family through a fresh database context opened from the
 * configured connection string for each call. List lets the injected dynamic-query strategy apply
 * the caller's filters, then left-joins the manager and the project view to build result objects.
 * The segment lookups and the existence check are single queries that return plain values.
 * AddSyncPost reads the project view and saves one external_sync row built from it. Calls share no
 * state beyond the two injected services.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.DynamicQuery;

namespace ZalsaLio.Infrastructure.Project
{
    /// <summary>
    /// Projects over table project. Each method opens and disposes its own context.
    /// </summary>
    public class ProjectRepository : IProjectRepository
    {
        /// <summary>
        /// Supplies the connection string that every method reads when it opens its context.
        /// </summary>
        private readonly ISystemOptions _systemOptions;
        /// <summary>
        /// Wraps context.project so that the caller's DynamicQueries can be applied as a Where
        /// filter.
        /// </summary>
        private readonly IDynamicQueryableStrategy _dynamicQueryableStrategy;

        public ProjectRepository(ISystemOptions systemOptions, IDynamicQueryableStrategy dynamicQueryableStrategy)
        {
            _systemOptions = systemOptions;
            _dynamicQueryableStrategy = dynamicQueryableStrategy;
        }

        /// <summary>
        /// The dynamic filters select the projects; the manager's name comes from salesman and the
        /// last invoice from projectview.
        /// </summary>
        public IEnumerable<IProjectDtoResult> List(IProjectQueryDto dto)
        {
            // The using declaration disposes the context when the method returns. ToList runs the
            // query first, so the results are already in memory before that happens.
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // int_manager is nullable, so s.id is cast to int? for the join. With DefaultIfEmpty,
            // projects that have no manager or no view row still appear once each.
            return (from x in _dynamicQueryableStrategy.Create(context.project).Where(dto.DynamicQueries)
                    join s in context.salesman on x.int_manager equals (int?)s.id into managers
                    from manager in managers.DefaultIfEmpty()
                    join v in context.projectview on x.id equals v.id into views
                    from view in views.DefaultIfEmpty()
                    select new ProjectDtoResult
                    {
                        // Each property copies a project column, except ManagerName and
                        // LastInvoice, which come from the joined rows. Those two are null when
                        // the join finds nothing.
                        Id = x.id,
                        Created = x.time_created,
                        Workingsite = x.str_workingsite,
                        ProjectNumber = x.str_project,
                        No = x.str_no,
                        Custom1 = x.int_custom1, Custom2 = x.int_custom2, Custom3 = x.int_custom3, Custom4 = x.int_custom4, Custom5 = x.int_custom5,
                        Custom6 = x.int_custom6, Custom7 = x.int_custom7, Custom8 = x.int_custom8, Custom9 = x.int_custom9, Custom10 = x.int_custom10,
                        Custom11 = x.int_custom11, Custom12 = x.int_custom12, Custom13 = x.int_custom13, Custom14 = x.int_custom14, Custom15 = x.int_custom15,
                        Custom16 = x.int_custom16, Custom17 = x.int_custom17, Custom18 = x.int_custom18, Custom19 = x.int_custom19, Custom20 = x.int_custom20,
                        Custom21 = x.int_custom21, Custom22 = x.int_custom22, Custom23 = x.int_custom23, Custom24 = x.int_custom24, Custom25 = x.int_custom25,
                        Custom26 = x.int_custom26, Custom27 = x.int_custom27, Custom28 = x.int_custom28, Custom29 = x.int_custom29, Custom30 = x.int_custom30,
                        CustomText1 = x.str_customtext1, CustomText2 = x.str_customtext2, CustomText3 = x.str_customtext3, CustomText4 = x.str_customtext4, CustomText5 = x.str_customtext5,
                        CustomText6 = x.str_customtext6, CustomText7 = x.str_customtext7, CustomText8 = x.str_customtext8, CustomText9 = x.str_customtext9, CustomText10 = x.str_customtext10,
                        CustomText11 = x.str_customtext11, CustomText12 = x.str_customtext12, CustomText13 = x.str_customtext13, CustomText14 = x.str_customtext14, CustomText15 = x.str_customtext15,
                        CustomText16 = x.str_customtext16, CustomText17 = x.str_customtext17, CustomText18 = x.str_customtext18, CustomText19 = x.str_customtext19, CustomText20 = x.str_customtext20,
                        CustomText21 = x.str_customtext21, CustomText22 = x.str_customtext22, CustomText23 = x.str_customtext23, CustomText24 = x.str_customtext24, CustomText25 = x.str_customtext25,
                        CustomText26 = x.str_customtext26, CustomText27 = x.str_customtext27, CustomText28 = x.str_customtext28, CustomText29 = x.str_customtext29, CustomText30 = x.str_customtext30,
                        Status = x.int_status,
                        DebitMethod = x.int_debitmethod,
                        Project0 = x.int_project0,
                        Project1 = x.int_project1,
                        Project2 = x.int_project2,
                        Start = x.time_start,
                        End = x.time_end,
                        Assigner = x.str_assigner,
                        Office = x.int_office,
                        Company = x.int_company,
                        Modified = x.time_modified,
                        LastInvoice = view.time_lastinvoice,
                        Manager = x.int_manager,
                        ManagerName = manager.str_name,
                        City = x.str_city,
                        PriceList = x.str_pricelist,
                        InvoiceAddress1 = x.str_invoice_address1,
                        InvoiceAddress2 = x.str_invoice_address2,
                        InvoicePostCode = x.str_invoice_postcode,
                        InvoiceCity = x.str_invoice_city,
                        Status1 = x.time_status1,
                        Status2 = x.time_status2,
                        Status4 = x.time_status4,
                        Status5 = x.time_status5,
                        Status6 = x.time_status6,
                        BuyerName = x.str_buyername,
                        BuyerPhone = x.str_buyerphone,
                        Notes = x.str_notes,
                        BuyerEmail = x.str_buyeremail,
                        InvoiceMarking = x.str_invoicemarking,
                        ReOpenedBysupplierInvoice = x.int_reopenedbysupplierinvoice,
                        InvoiceEmail = x.str_invoice_email,
                        Corporateno = x.str_corporateno,
                        Latitude = x.dec_latitude,
                        Longitude = x.dec_longitude,
                        Comment = x.str_comment,
                        Price = x.int_price
                    }).ToList();
        }

        /// <summary>
        /// Project0 of a project with these Project1 and Project2 segments; 0 when none has one.
        /// </summary>
        public int GetProject0(int project1, int project2)
        {
            // A new context is opened and disposed per call, like every method here.
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Rows with a null Project0 are excluded, so a null from FirstOrDefault can only mean
            // no match, and it becomes 0. No ordering is applied, so if matching rows hold
            // different values, which one is returned is not fixed. For example, if rows with
            // segments (3, 5) hold Project0 values null and 7, the result is 7.
            return context.project.Where(x => x.int_project1 == project1 && x.int_project2 == project2 && x.int_project0 != null)
                .Select(x => x.int_project0).FirstOrDefault() ?? 0;
        }

        /// <summary>
        /// Project1 of a project with this Project2 segment; 0 when none has one.
        /// </summary>
        public int GetProject1(int project2)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Same pattern with one segment. Nulls are filtered out first and no match yields 0.
            return context.project.Where(x => x.int_project2 == project2 && x.int_project1 != null)
                .Select(x => x.int_project1).FirstOrDefault() ?? 0;
        }

        /// <summary>
        /// Both the project number and the company must match exactly. A number used by another
        /// company does not count.
        /// </summary>
        public bool CheckIfProjectExists(string strprojectNo, int company)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Any stops at the first match and returns only a boolean, so no project rows are
            // loaded.
            return context.project.Any(x => x.str_project == strprojectNo && x.int_company == company);
        }

        /// <summary>
        /// Records an export of the project as an external_sync row holding its data; an unknown
        /// project id is ignored.
        /// </summary>
        public void AddSyncPost(IAddSyncPostDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // The row comes from projectview rather than project, so the sync post is built from
            // the view's columns.
            var project = context.projectview.FirstOrDefault(x => x.id == dto.ProjectId);
            if (project == null)
                return;
            // CreateSyncPost builds the row from the view, and the callback copies the caller's
            // sync fields onto it before it is added.
            context.ExternalSyncs.Add(project.CreateSyncPost(x =>
            {
                x.str_updateid = dto.UpdateId;
                x.int_salesman = dto.SalesmanId;
                x.int_noretry = dto.NoRetry;
                x.time_executed = dto.Executed;
                x.int_attempts = dto.Attempts;
                x.str_debugdata = dto.DebugData;
                x.time_completed = dto.Completed;
                x.str_error = dto.Error;
            }));
            // A single save writes the new row, and nothing is saved when the project is not
            // found.
            context.SaveChanges();
        }
    }
}
