/*
 * Reads and writes work orders and their comments, time reports, schemes and sync posts through
 * the Entity Framework context. Every public method apart from the constructor opens a new context
 * from the configured connection string and disposes it before returning. Import is the main write
 * path. InitImportWorkOrder finds or builds the order, Import copies the supplied fields onto it
 * and saves, then adds manual pre-invoice lines and saves again. For a new order it then runs the
 * price update, the export sync post, scheme creation and the first comment, in that order. Most
 * private helpers take the caller's open context, so they must run inside that using block.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using ZalsaLio.Infrastructure.DynamicQuery;
using ZalsaLio.Infrastructure.Specifications;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.ReferenceSegments;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using ZalsaLio.EntityFramework.Queries;
using ZalsaLio.Core.Types.Models;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.Core.Types.Extensions.DateTime.RemoveTimeStamp;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using ZalsaLio.Core.Types.Enums;
using System.Xml.Serialization;

namespace ZalsaLio.Infrastructure.Workorder
{
    using ExternalSync = ZalsaLio.EntityFramework.ExternalSync;
    using ImportedCustomer = ZalsaLio.EntityFramework.ImportedCustomer;
    using Salesman = ZalsaLio.EntityFramework.Salesman;

    /// <summary>
    /// Holds no state beyond the four injected services. Each call opens and disposes its own
    /// context, so no tracked entity survives between calls. Results are materialised with ToList
    /// or FirstOrDefault before the context closes.
    /// </summary>
    public class WorkorderRepository : IWorkorderRepository
    {
        /// <summary>
        /// Supplies DatabaseConnectionString for every context and SystemBaseUrl for the price
        /// update request.
        /// </summary>
        private readonly ISystemOptions _systemOptions;
        /// <summary>
        /// Turns the specification names carried by an import DTO into query criteria for finding
        /// an existing work order, project, manager and salesman.
        /// </summary>
        private readonly ISpecificationStrategy _specificationStrategy;
        /// <summary>
        /// Wraps the Workorder set so GetModifiedWorkorderStatus can apply the caller's
        /// DynamicQueries filters to it.
        /// </summary>
        private readonly IDynamicQueryableStrategy _dynamicQueryableStrategy;
        /// <summary>
        /// Only UpdatePrices writes to it. It logs a failed price update instead of letting the
        /// failure abort the import.
        /// </summary>
        private readonly ILogger _logger;

        /// <summary>
        /// Stores the services as given; nothing is called on them here.
        /// </summary>
        public WorkorderRepository(ISystemOptions systemOptions, ISpecificationStrategy specificationStrategy,
            IDynamicQueryableStrategy dynamicQueryableStrategy, ILogger<WorkorderRepository> logger)
        {
            _systemOptions = systemOptions;
            _specificationStrategy = specificationStrategy;
            _dynamicQueryableStrategy = dynamicQueryableStrategy;
            _logger = logger;
        }

        public IReferenceSegments FindById(string id)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The key is compared as text, so an id string that is not a number simply matches
                // no row. Only the id and the three project parts are fetched.
                var workorder = db.Workorder.Where(x => x.Id.ToString() == id)
                    .Select(x => new {x.Id, x.Project0, x.Project1, x.Project2}).FirstOrDefault();
                // No matching order gives null rather than an empty segment set.
                if (workorder == null)
                {
                    return null;
                }

                // Missing project parts become 0, so an order without a project yields segments
                // 0/0/0.
                return new ReferenceSegments
                {
                    WorkorderId = workorder?.Id,
                    Project0 = workorder.Project0 ?? default(int),
                    Project1 = workorder.Project1 ?? default(int),
                    Project2 = workorder.Project2 ?? default(int)
                };
            }
        }

        /// <summary>
        /// Returns the tracked work order that the import will fill in. This is the order matched
        /// by the DTO's WorkorderSpecification if there is one. Otherwise a new order is built from
        /// a matched project or the default project, or with no project when neither is found. A
        /// new order has Id 0 until it is saved, and Import uses that to tell a create from an
        /// update.
        /// </summary>
        private ZalsaLio.EntityFramework.Workorder InitImportWorkOrder(Entities db, IWorkorderImportDto workorderImport)
        {
            // An existing match returns at once and skips the project lookup and both
            // invoice-separate steps, so those steps only shape new orders.
            var workorder = db.Workorder.FirstOrDefault(_specificationStrategy
                .Create<IWorkorderImportDto, ZalsaLio.EntityFramework.Workorder>(workorderImport.WorkorderSpecification,
                    workorderImport).Criteria());
            if (workorder != null)
            {
                return workorder;
            }

            var project = db.project.FirstOrDefault(_specificationStrategy
                .Create<IWorkorderImportDto, project>(workorderImport.ProjectSpecification, workorderImport)
                .Criteria());
            // When the ProjectSpecification finds nothing, the DTO's DefaultProject parts and
            // CompanyId are tried as an exact four-column match.
            if (project == null)
            {
                project = db.project.FirstOrDefault(x => x.int_project0 == workorderImport.DefaultProject.Project0 &&
                                                         x.int_project1 == workorderImport.DefaultProject.Project1 &&
                                                         x.int_project2 == workorderImport.DefaultProject.Project2 &&
                                                         x.int_company == workorderImport.CompanyId);
            }

            // A found project creates the order through CreateWorkorder. Otherwise
            // Workorder.Create builds one for the company and copies the DTO's Project parts,
            // which stay null when Project is null.
            workorder = project?.CreateWorkorder() ?? ZalsaLio.EntityFramework.Workorder.Create(workorderImport.CompanyId, x =>
            {
                x.Project0 = workorderImport.Project?.Project0;
                x.Project1 = workorderImport.Project?.Project1;
                x.Project2 = workorderImport.Project?.Project2;
            });

            // The copy runs before SetCustomerInvoiceToInvoiceSeparate. Any field that both calls
            // touch ends with the value from the customer step.
            if (workorderImport.ShouldCopyInvoiceToInvoiceSeparate())
            {
                workorder.CopyInvoiceToInvoiceSeparate();
            }

            if (workorderImport.ShouldSetCustomerToInvoiceSeparate())
            {
                ImportedCustomer importedCustomer = null;
                // A missing corporate number becomes an empty string. The value "-" skips the
                // customer lookup, so importedCustomer stays null while "-" itself is still passed
                // on below.
                string custNoSep = workorderImport.CorporateNoSeparate.GetValueOrDefault(null) ?? string.Empty;
                if (custNoSep != "-")
                {
                    // Fallback key: the first two characters are dropped and the rest is passed
                    // through Truncate(10). For example, "AB12345" gives "12345". A one-character
                    // value is kept as is, and exactly two characters give an empty key.
                    string custNoSepTrimmed = custNoSep.Length >= 2 ? custNoSep.Substring(2).Truncate(10) : custNoSep;
                    // The exact number is tried first within the order's company, then the
                    // shortened one. If both miss, importedCustomer is null.
                    importedCustomer =
                        db.imported_customer.FirstOrDefault(x =>
                            x.str_corporateno == custNoSep && x.int_company == workorder.CompanyId) ??
                        db.imported_customer.FirstOrDefault(x =>
                            x.str_corporateno == custNoSepTrimmed && x.int_company == workorder.CompanyId);
                }

                // Receives the raw number as well as the customer that was found, which may be
                // null.
                workorder.SetCustomerInvoiceToInvoiceSeparate(importedCustomer, custNoSep);
            }

            // The order is handed to the context here and saved later by Import. If Import returns
            // early, nothing is written.
            db.Workorder.Add(workorder);
            return workorder;
        }

        /// <summary>
        /// True when the work order has a row in purge_case_line with entity 'workorder'. The SQL
        /// first checks object_id, so a database without that table returns 0 and no order counts
        /// as purged. The id is passed as a SqlParameter rather than spliced into the SQL text.
        /// </summary>
        private static bool IsPurged(Entities db, int workorderId)
        {
            return db.Database.SqlQuery<int>("if object_id('purge_case_line') is null select 0 else select count(*) from purge_case_line where str_entity = 'workorder' and int_entityid = @workorderId", new SqlParameter("workorderId", workorderId)).FirstOrDefault() > 0;
        }

        /// <summary>
        /// Creates or updates a work order from an import DTO. It returns Success with the order
        /// id. It returns Success false when the order already exists and updates are not allowed,
        /// or when the order is purged.
        /// </summary>
        public IWorkorderImportDtoResult Import(IWorkorderImportDto workorderImport)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var workorder = InitImportWorkOrder(db, workorderImport);
                // Id 0 marks an order built by InitImportWorkOrder that has never been saved; a
                // matched existing order carries its stored key.
                bool workorderCreate = (workorder.Id == 0);
                // Both refusals return before any SaveChanges. The disposed context drops the
                // order, and nothing is written.
                if (!workorderImport.AllowUpdate && !workorderCreate)
                {
                    return new WorkorderImportDtoResult
                    {
                        Success = false
                    };
                }

                // Only existing orders are checked for purging, since a new order has no stored id
                // to look up.
                if (!workorderCreate && IsPurged(db, workorder.Id))
                {
                    return new WorkorderImportDtoResult { Success = false };
                }

                // Status goes through SetStatus rather than the property. With no imported status,
                // the current status is cast to int and back, so SetStatus still runs with an
                // unchanged value.
                workorder
                    .SetStatus((WorkorderStatus) (workorderImport.Status.GetValueOrDefault(null) ?? (int) workorder.Status));
                // Each assignment below follows one rule: use the imported value if the import
                // holds one, otherwise keep the order's current value. An update therefore cannot
                // clear a field to null.
                workorder.Comment = workorderImport.Comment.GetValueOrDefault(null) ?? workorder.Comment;
                workorder.Description = workorderImport.Description.GetValueOrDefault(null) ?? workorder.Description;
                workorder.Postcode = workorderImport.Postcode.GetValueOrDefault(null) ?? workorder.Postcode;
                workorder.City = workorderImport.City.GetValueOrDefault(null) ?? workorder.City;
                workorder.ContactPerson = workorderImport.ContactPerson.GetValueOrDefault(null) ?? workorder.ContactPerson;
                workorder.ContactPhone = workorderImport.ContactPhone.GetValueOrDefault(null) ?? workorder.ContactPhone;
                workorder.ContactEmail = workorderImport.ContactEmail.GetValueOrDefault(null) ?? workorder.ContactEmail;
                workorder.WorkingSite = workorderImport.Workingsite.GetValueOrDefault(null) ?? workorder.WorkingSite;
                workorder.InvoiceMarkingSeparate =
                    workorderImport.InvoiceMarkingSeparate.GetValueOrDefault(null) ?? workorder.InvoiceMarkingSeparate;
                workorder.PriceListSeparate = workorderImport.PriceListSeperate.GetValueOrDefault(null) ?? workorder.PriceListSeparate;
                // RemoveTimeStamp is applied to whichever value wins, so an existing Start is also
                // cut to its date; a null Start stays null.
                workorder.Start = (workorderImport.Start.GetValueOrDefault(null) ?? workorder.Start)?.RemoveTimeStamp();
                workorder.Time = workorderImport.Time.GetValueOrDefault(null) ?? workorder.Time;
                // Manager and salesman are looked up in salesman through their specifications. No
                // match keeps the current id, so an import cannot clear either one.
                workorder.ManagerId = db.salesman.FirstOrDefault(_specificationStrategy
                    .Create<IWorkorderImportDto, Salesman>(workorderImport.ManagerSpecification, workorderImport)
                    .Criteria())?.id ?? workorder.ManagerId;
                workorder.SalesmanId = db.salesman.FirstOrDefault(_specificationStrategy
                    .Create<IWorkorderImportDto, Salesman>(workorderImport.SalesmanSpecification, workorderImport)
                    .Criteria())?.id ?? workorder.SalesmanId;
                workorder.OrderType = workorderImport.OrderType.GetValueOrDefault(null) ?? workorder.OrderType;
                workorder.DebitMethod = workorderImport.DebitMethod.GetValueOrDefault(null) ?? workorder.DebitMethod;
                // ExternalSystem and ExternalReference set here are the columns that the external
                // lookups further down filter on.
                workorder.ExternalSystem = workorderImport.ExternalSystem.GetValueOrDefault(null) ?? workorder.ExternalSystem;
                workorder.ExternalReference = workorderImport.ExternalReference.GetValueOrDefault(null) ?? workorder.ExternalReference;
                workorder.OrderMarking = workorderImport.OrderMarking.GetValueOrDefault(null) ?? workorder.OrderMarking;
                workorder.OfficeId = workorderImport.OfficeId.GetValueOrDefault(null) ?? workorder.OfficeId;
                workorder.Custom1 = workorderImport.Custom1.GetValueOrDefault(null) ?? workorder.Custom1;
                workorder.Custom2 = workorderImport.Custom2.GetValueOrDefault(null) ?? workorder.Custom2;
                workorder.Custom3 = workorderImport.Custom3.GetValueOrDefault(null) ?? workorder.Custom3;
                workorder.Custom4 = workorderImport.Custom4.GetValueOrDefault(null) ?? workorder.Custom4;
                workorder.Custom5 = workorderImport.Custom5.GetValueOrDefault(null) ?? workorder.Custom5;
                workorder.Custom6 = workorderImport.Custom6.GetValueOrDefault(null) ?? workorder.Custom6;
                workorder.Custom7 = workorderImport.Custom7.GetValueOrDefault(null) ?? workorder.Custom7;
                workorder.Custom8 = workorderImport.Custom8.GetValueOrDefault(null) ?? workorder.Custom8;
                workorder.Custom9 = workorderImport.Custom9.GetValueOrDefault(null) ?? workorder.Custom9;
                workorder.Custom10 = workorderImport.Custom10.GetValueOrDefault(null) ?? workorder.Custom10;
                workorder.Custom11 = workorderImport.Custom11.GetValueOrDefault(null) ?? workorder.Custom11;
                workorder.Custom12 = workorderImport.Custom12.GetValueOrDefault(null) ?? workorder.Custom12;
                workorder.Custom13 = workorderImport.Custom13.GetValueOrDefault(null) ?? workorder.Custom13;
                workorder.Custom14 = workorderImport.Custom14.GetValueOrDefault(null) ?? workorder.Custom14;
                workorder.Custom15 = workorderImport.Custom15.GetValueOrDefault(null) ?? workorder.Custom15;
                workorder.Custom16 = workorderImport.Custom16.GetValueOrDefault(null) ?? workorder.Custom16;
                workorder.Custom17 = workorderImport.Custom17.GetValueOrDefault(null) ?? workorder.Custom17;
                workorder.Custom18 = workorderImport.Custom18.GetValueOrDefault(null) ?? workorder.Custom18;
                workorder.Custom19 = workorderImport.Custom19.GetValueOrDefault(null) ?? workorder.Custom19;
                workorder.Custom20 = workorderImport.Custom20.GetValueOrDefault(null) ?? workorder.Custom20;
                workorder.Custom21 = workorderImport.Custom21.GetValueOrDefault(null) ?? workorder.Custom21;
                workorder.Custom22 = workorderImport.Custom22.GetValueOrDefault(null) ?? workorder.Custom22;
                workorder.Custom23 = workorderImport.Custom23.GetValueOrDefault(null) ?? workorder.Custom23;
                workorder.Custom24 = workorderImport.Custom24.GetValueOrDefault(null) ?? workorder.Custom24;
                workorder.Custom25 = workorderImport.Custom25.GetValueOrDefault(null) ?? workorder.Custom25;
                workorder.Custom26 = workorderImport.Custom26.GetValueOrDefault(null) ?? workorder.Custom26;
                workorder.Custom27 = workorderImport.Custom27.GetValueOrDefault(null) ?? workorder.Custom27;
                workorder.Custom28 = workorderImport.Custom28.GetValueOrDefault(null) ?? workorder.Custom28;
                workorder.Custom29 = workorderImport.Custom29.GetValueOrDefault(null) ?? workorder.Custom29;
                workorder.Custom30 = workorderImport.Custom30.GetValueOrDefault(null) ?? workorder.Custom30;
                workorder.CustomText1 = workorderImport.CustomText1.GetValueOrDefault(null) ?? workorder.CustomText1;
                workorder.CustomText2 = workorderImport.CustomText2.GetValueOrDefault(null) ?? workorder.CustomText2;
                workorder.CustomText3 = workorderImport.CustomText3.GetValueOrDefault(null) ?? workorder.CustomText3;
                workorder.CustomText4 = workorderImport.CustomText4.GetValueOrDefault(null) ?? workorder.CustomText4;
                workorder.CustomText5 = workorderImport.CustomText5.GetValueOrDefault(null) ?? workorder.CustomText5;
                workorder.CustomText6 = workorderImport.CustomText6.GetValueOrDefault(null) ?? workorder.CustomText6;
                workorder.CustomText7 = workorderImport.CustomText7.GetValueOrDefault(null) ?? workorder.CustomText7;
                workorder.CustomText8 = workorderImport.CustomText8.GetValueOrDefault(null) ?? workorder.CustomText8;
                workorder.CustomText9 = workorderImport.CustomText9.GetValueOrDefault(null) ?? workorder.CustomText9;
                workorder.CustomText10 = workorderImport.CustomText10.GetValueOrDefault(null) ?? workorder.CustomText10;
                workorder.CustomText11 = workorderImport.CustomText11.GetValueOrDefault(null) ?? workorder.CustomText11;
                workorder.CustomText12 = workorderImport.CustomText12.GetValueOrDefault(null) ?? workorder.CustomText12;
                workorder.CustomText13 = workorderImport.CustomText13.GetValueOrDefault(null) ?? workorder.CustomText13;
                workorder.CustomText14 = workorderImport.CustomText14.GetValueOrDefault(null) ?? workorder.CustomText14;
                workorder.CustomText15 = workorderImport.CustomText15.GetValueOrDefault(null) ?? workorder.CustomText15;
                workorder.CustomText16 = workorderImport.CustomText16.GetValueOrDefault(null) ?? workorder.CustomText16;
                workorder.CustomText17 = workorderImport.CustomText17.GetValueOrDefault(null) ?? workorder.CustomText17;
                workorder.CustomText18 = workorderImport.CustomText18.GetValueOrDefault(null) ?? workorder.CustomText18;
                workorder.CustomText19 = workorderImport.CustomText19.GetValueOrDefault(null) ?? workorder.CustomText19;
                workorder.CustomText20 = workorderImport.CustomText20.GetValueOrDefault(null) ?? workorder.CustomText20;
                workorder.CustomText21 = workorderImport.CustomText21.GetValueOrDefault(null) ?? workorder.CustomText21;
                workorder.CustomText22 = workorderImport.CustomText22.GetValueOrDefault(null) ?? workorder.CustomText22;
                workorder.CustomText23 = workorderImport.CustomText23.GetValueOrDefault(null) ?? workorder.CustomText23;
                workorder.CustomText24 = workorderImport.CustomText24.GetValueOrDefault(null) ?? workorder.CustomText24;
                workorder.CustomText25 = workorderImport.CustomText25.GetValueOrDefault(null) ?? workorder.CustomText25;
                workorder.CustomText26 = workorderImport.CustomText26.GetValueOrDefault(null) ?? workorder.CustomText26;
                workorder.CustomText27 = workorderImport.CustomText27.GetValueOrDefault(null) ?? workorder.CustomText27;
                workorder.CustomText28 = workorderImport.CustomText28.GetValueOrDefault(null) ?? workorder.CustomText28;
                workorder.CustomText29 = workorderImport.CustomText29.GetValueOrDefault(null) ?? workorder.CustomText29;
                workorder.CustomText30 = workorderImport.CustomText30.GetValueOrDefault(null) ?? workorder.CustomText30;
                workorder.InvoiceNameSeparate = workorderImport.InvoiceNameSeparate.GetValueOrDefault(null) ?? workorder.InvoiceNameSeparate;
                workorder.BuyerNameSeparate = workorderImport.BuyerNameSeparate.GetValueOrDefault(null) ?? workorder.BuyerNameSeparate;
                workorder.BuyerEmailSeparate = workorderImport.BuyerEmailSeparate.GetValueOrDefault(null) ?? workorder.BuyerEmailSeparate;
                workorder.BuyerPhoneSeparate = workorderImport.BuyerPhoneSeparate.GetValueOrDefault(null) ?? workorder.BuyerPhoneSeparate;
                // Only an order that the change tracker reports as Modified gets a new Modified
                // time.
                if (db.Entry(workorder).State == EntityState.Modified)
                {
                    workorder.Modified = DateTime.Now;
                }

                db.SaveChanges(); //We need to save here to keep the preinvoicearticle record when the preinvoicelinemanual changes
                // Each imported line always creates a new manual pre-invoice line on the order.
                // Existing lines are never matched or updated, and an empty list adds nothing.
                foreach (var preInvoiceLineManualImport in workorderImport.PreInvoiceLineManualImportDtos)
                {
                    var preInvoiceLineManual = workorder.CreatePreInvoiceLineManual();
                    // The article is resolved for the order's company, or company 0 when CompanyId
                    // is null, using the imported article number or the line's current one. The
                    // field assignments come after SetArticle. An imported value replaces whatever
                    // the line holds at that point, and a missing value keeps it.
                    preInvoiceLineManual.SetArticle(db.GetPreInvoiceLineManualArticle(
                        workorder.CompanyId ?? 0, preInvoiceLineManualImport.ArticleNo.GetValueOrDefault(null) ?? preInvoiceLineManual.str_article_no, "article_unit"));
                    preInvoiceLineManual.time_date =
                        preInvoiceLineManualImport.Date.GetValueOrDefault(null) ?? preInvoiceLineManual.time_date;
                    preInvoiceLineManual.dec_quantity =
                        preInvoiceLineManualImport.Quantity.GetValueOrDefault(null) ?? preInvoiceLineManual.dec_quantity;
                    preInvoiceLineManual.dec_discount =
                        preInvoiceLineManualImport.Discount.GetValueOrDefault(null) ?? preInvoiceLineManual.dec_discount;
                    preInvoiceLineManual.int_exclude =
                        preInvoiceLineManualImport.Exclude.GetValueOrDefault(null) ?? preInvoiceLineManual.int_exclude;
                    preInvoiceLineManual.int_flags = preInvoiceLineManualImport.Flags.GetValueOrDefault(null) ?? preInvoiceLineManual.int_flags;
                    preInvoiceLineManual.int_nocost =
                        preInvoiceLineManualImport.NoCost.GetValueOrDefault(null) ?? preInvoiceLineManual.int_nocost;
                    preInvoiceLineManual.int_summaryextra = preInvoiceLineManualImport.SummaryExtra.GetValueOrDefault(null) ??
                                                            preInvoiceLineManual.int_summaryextra;
                    preInvoiceLineManual.str_name = preInvoiceLineManualImport.Name.GetValueOrDefault(null) ?? preInvoiceLineManual.str_name;
                    preInvoiceLineManual.str_article_no =
                        preInvoiceLineManualImport.ArticleNo.GetValueOrDefault(null) ?? preInvoiceLineManual.str_article_no;
                    preInvoiceLineManual.int_supplier =
                        preInvoiceLineManualImport.Supplier.GetValueOrDefault(null) ?? preInvoiceLineManual.int_supplier;
                    preInvoiceLineManual.int_unit = preInvoiceLineManualImport.Unit.GetValueOrDefault(null) ?? preInvoiceLineManual.int_unit;
                    preInvoiceLineManual.str_unit = preInvoiceLineManualImport.UnitName.GetValueOrDefault(null) ?? preInvoiceLineManual.str_unit;
                    preInvoiceLineManual.dec_pricebuy =
                        preInvoiceLineManualImport.PriceBuy.GetValueOrDefault(null) ?? preInvoiceLineManual.dec_pricebuy;
                    preInvoiceLineManual.dec_price = preInvoiceLineManualImport.Price.GetValueOrDefault(null) ?? preInvoiceLineManual.dec_price;
                    preInvoiceLineManual.str_imported_articleno =
                        preInvoiceLineManualImport.ImportedArticleNo.GetValueOrDefault(null) ?? preInvoiceLineManual.str_imported_articleno;
                    preInvoiceLineManual.str_imported_name =
                        preInvoiceLineManualImport.ImportedName.GetValueOrDefault(null) ?? preInvoiceLineManual.str_imported_name;
                    preInvoiceLineManual.int_producttype =
                        preInvoiceLineManualImport.ProductType.GetValueOrDefault(null) ?? preInvoiceLineManual.int_producttype;
                    // Marked Added explicitly so that the second SaveChanges inserts the line.
                    db.Entry(preInvoiceLineManual).State = EntityState.Added;
                }

                // Persists the new lines. The post-create steps below run only after both saves,
                // and they read workorder.Id.
                db.SaveChanges();
                // Only new orders get these steps, in this order: price update request, export
                // sync post, schemes from custom fields, schemes from project defaults, initial
                // system comment. SetProjectDefaultResources reuses the work order scheme that
                // SetWorkorderResources may have created. Each step that writes calls SaveChanges
                // itself, so an exception partway leaves the order and the earlier steps stored.
                if (workorderCreate)
                {
                    UpdatePrices(workorder);
                    CreateExternalSyncExportPost(db, workorder);
                    SetWorkorderResources(db, workorder);
                    SetProjectDefaultResources(db, workorder);
                    CreateComment(db, workorder);
                }

                return new WorkorderImportDtoResult
                {
                    Success = true,
                    Result = new WorkorderDtoResult {Id = workorder.Id}
                };
            }
        }

        /// <summary>
        /// True only when an order with this id exists in the given company, so an id from another
        /// company gives false.
        /// </summary>
        public bool CheckIfWorkorderExists(string strWorkorderID, int company)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The text id is converted with ToInt, with 0 passed as its argument.
                var workorderId = strWorkorderID.ToInt(0);
                return db.Workorder.Where(x => x.Id == workorderId && x.CompanyId == company).Any();
            }
        }

        /// <summary>
        /// Lists the id and external reference of the external system's orders, optionally narrowed
        /// by included statuses, excluded statuses and a start time. Status is not filled in the
        /// result.
        /// </summary>
        public IEnumerable<IExternalWorkorderUpdatesDtoResult> GetExternalWorkordersByStatuses(IGetExternalWorkordersByStatusesDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Filters are added one by one to the same IQueryable and run as a single query at
                // ToList.
                IQueryable<ZalsaLio.EntityFramework.Workorder> queryable = db.Workorder.AsQueryable();
                // A null or empty include list adds no filter rather than matching nothing; the
                // exclude list below works the same way.
                if (dto.IncludeStatus != null && dto.IncludeStatus.Any())
                {
                    queryable = queryable.Where(x => dto.IncludeStatus.Contains(x.Status));
                }
                if (dto.ExcludeStatus != null && dto.ExcludeStatus.Any())
                {
                    queryable = queryable.Where(x => !dto.ExcludeStatus.Contains(x.Status));
                }

                // FetchFrom is inclusive here, and orders with no Modified time are dropped.
                // GetExternalWorkorderUpdates uses a strict comparison instead.
                if (dto.FetchFrom != null)
                {
                    queryable = queryable.Where(x => x.Modified != null && x.Modified.Value >= dto.FetchFrom);
                }

                return queryable.Where(x => x.ExternalSystem == dto.ExternalSystem)
                    .Select(x => new ExternalWorkorderUpdatesDtoResult
                    {
                        WorkorderId = x.Id,
                        ExternalReference = x.ExternalReference
                    }).ToList();
            }
        }

        /// <summary>
        /// Returns the external system's orders modified strictly after FetchFrom, with their
        /// status. Any order whose SplitReference is neither 0 nor null is left out.
        /// </summary>
        public IEnumerable<IExternalWorkorderUpdatesDtoResult> GetExternalWorkorderUpdates(
            IExternalWorkorderUpdatesDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.Workorder
                    .Where(x => x.ExternalSystem == dto.ExternalSystem && x.Modified > dto.FetchFrom &&
                                (x.SplitReference == 0 || x.SplitReference == null))
                    .Select(x => new ExternalWorkorderUpdatesDtoResult
                    {
                        WorkorderId = x.Id,
                        ExternalReference = x.ExternalReference,
                        Status = x.Status
                    }).ToList();
            }
        }

        /// <summary>
        /// Applies the caller's DynamicQueries to the Workorder set, then keeps orders whose
        /// Created and Modified values differ. It projects status, every custom field and the
        /// comment.
        /// </summary>
        public IEnumerable<IExportWorkorderDtoResult> GetModifiedWorkorderStatus(IWorkorderQueryDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Status2 is returned under the name ChangedToCompleted.
                return _dynamicQueryableStrategy.Create(db.Workorder).Where(dto.DynamicQueries)
                    .Where(x => x.Created != x.Modified)
                    .Select(x => new ExportWorkorderDtoResult()
                    {
                        Id = x.Id,
                        ExternalReference = x.ExternalReference,
                        Status = x.Status,
                        Company = x.CompanyId,
                        Custom7 = x.Custom7,
                        Modified = x.Modified,
                        ExternalSystem = x.ExternalSystem,
                        Custom1 = x.Custom1,
                        Custom2 = x.Custom2,
                        Custom3 = x.Custom3,
                        Custom4 = x.Custom4,
                        Custom5 = x.Custom5,
                        Custom6 = x.Custom6,
                        Custom8 = x.Custom8,
                        Custom9 = x.Custom9,
                        Custom10 = x.Custom10,
                        Custom11 = x.Custom11,
                        Custom12 = x.Custom12,
                        Custom13 = x.Custom13,
                        Custom14 = x.Custom14,
                        Custom15 = x.Custom15,
                        Custom16 = x.Custom16,
                        Custom17 = x.Custom17,
                        Custom18 = x.Custom18,
                        Custom19 = x.Custom19,
                        Custom20 = x.Custom20,
                        Custom21 = x.Custom21,
                        Custom22 = x.Custom22,
                        Custom23 = x.Custom23,
                        Custom24 = x.Custom24,
                        Custom25 = x.Custom25,
                        Custom26 = x.Custom26,
                        Custom27 = x.Custom27,
                        Custom28 = x.Custom28,
                        Custom29 = x.Custom29,
                        Custom30 = x.Custom30,
                        CustomText1 = x.CustomText1,
                        CustomText2 = x.CustomText2,
                        CustomText3 = x.CustomText3,
                        CustomText4 = x.CustomText4,
                        CustomText5 = x.CustomText5,
                        CustomText6 = x.CustomText6,
                        CustomText7 = x.CustomText7,
                        CustomText8 = x.CustomText8,
                        CustomText9 = x.CustomText9,
                        CustomText10 = x.CustomText10,
                        CustomText11 = x.CustomText11,
                        CustomText12 = x.CustomText12,
                        CustomText13 = x.CustomText13,
                        CustomText14 = x.CustomText14,
                        CustomText15 = x.CustomText15,
                        CustomText16 = x.CustomText16,
                        CustomText17 = x.CustomText17,
                        CustomText18 = x.CustomText18,
                        CustomText19 = x.CustomText19,
                        CustomText20 = x.CustomText20,
                        CustomText21 = x.CustomText21,
                        CustomText22 = x.CustomText22,
                        CustomText23 = x.CustomText23,
                        CustomText24 = x.CustomText24,
                        CustomText25 = x.CustomText25,
                        CustomText26 = x.CustomText26,
                        CustomText27 = x.CustomText27,
                        CustomText28 = x.CustomText28,
                        CustomText29 = x.CustomText29,
                        CustomText30 = x.CustomText30,
                        ChangedToCompleted = x.Status2,
                        Comment = x.Comment
                    }
                    ).ToList();
            }
        }

        /// <summary>
        /// Sums quantities on certified time report lines of the order whose article belongs to the
        /// categories returned by GetObjectValueTree for the requested category.
        /// </summary>
        public ISumArticleCategoryTimeDtoResult SumArticleCategoryHours(ISumArticleCategoryTimeDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Status 1 is the value that every time report query in this file treats as
                // certified.
                const int certified = 1;
                // The category values and article numbers are fetched first and listed in memory.
                // The sum query below receives them as a fixed list for Contains.
                var articleCategories = db.GetObjectValueTree("article_category", dto.ArticleCategory);
                var articles = db.article
                    .Where(x => articleCategories.Contains(x.int_category)).Select(x => x.str_no).ToList();
                // The sum is over a nullable quantity, so no matching lines gives null, which
                // becomes 0 below.
                var sum = (from timereport_line in db.timereport_line
                    join timereport in db.TimeReport on timereport_line.int_timereport equals timereport.Id
                    where
                        timereport.WorkorderId == dto.WorkorderId &&
                        timereport.Status == certified &&
                        articles.Contains(timereport_line.str_article_no)
                    select timereport_line.dec_quantity).Sum();
                return new SumArticleCategoryTimeDtoResult(sum ?? default(decimal));
            }
        }

        /// <summary>
        /// Loads the order by key in a new context and sets its status through SetStatus before
        /// saving.
        /// </summary>
        public void UpdateStatus(IUpdateStatusDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                db.Workorder.Find(dto.Id)
                    .SetStatus(dto.Status); //We need to use the method to set the Workorder status
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Returns the description of the order's newest certified time report by Date, or null
        /// when the order has none.
        /// </summary>
        public ILastTimeReportDtoResult GetLastTimeReport(ILastTimeReportDto dto)
        {
            const int certifiedStatus = 1;
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.TimeReport
                    .Where(x => x.WorkorderId == dto.WorkorderId && x.Status == certifiedStatus)
                    .OrderByDescending(x => x.Date)
                    .Select(x => new LastTimeReportDtoResult
                    {
                        Description = x.Description
                    }).FirstOrDefault();
            }
        }

        /// <summary>
        /// Returns every certified time report of the order, newest Date first. WorkorderId is
        /// filled from the argument rather than read from each row.
        /// </summary>
        public List<TimeReportModel> GetCertifiedTimeReports(int workorderId)
        {
            const int certifiedStatus = 1;
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.TimeReport
                    .Where(x => x.WorkorderId == workorderId && x.Status == certifiedStatus)
                    .OrderByDescending(x => x.Date)
                    .Select(x => new TimeReportModel()
                    {
                        Id = x.Id,
                        WorkorderId = workorderId,
                        SalesmanId = x.Salesman,
                        Date = x.Date,
                        Category = x.Category,
                        Status = x.Status,
                        Comment = x.Comment,
                        Description = x.Description
                    })
                    .ToList();
            }
        }

        /// <summary>
        /// Adds a comment to the order found by id and does nothing when there is no such order.
        /// SystemGenerated maps to int_system 1 or 0. That value decides whether the comment can
        /// appear in GetExternalWorkorderCommentsUpdates (not 1) or in GetLatestSystemComment (1).
        /// </summary>
        public void AddComment(IAddWorkorderCommentDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var workorder = db.Workorder.FirstOrDefault(x => x.Id == dto.Id);
                if (workorder == null)
                {
                    return;
                }

                var comment = workorder.CreateComment(x =>
                {
                    x.str_comment = dto.Comment;
                    x.int_salesman = dto.Salesman;
                    x.int_system = dto.SystemGenerated ? 1 : 0;
                });
                // The comment is saved at once, and the caller gets no id or result back.
                db.comment.Add(comment);
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Works like the overload above, but the order is found by external reference and external
        /// system. With several matches, only the first one returned gets the comment.
        /// </summary>
        public void AddComment(IAddExternalWorkorderCommentDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var workorder = db.Workorder.FirstOrDefault(x =>
                    x.ExternalReference == dto.ExternalReference && x.ExternalSystem == dto.ExternalSystem);
                if (workorder == null)
                {
                    return;
                }

                var comment = workorder.CreateComment(x =>
                {
                    x.str_comment = dto.Comment;
                    x.int_salesman = dto.Salesman;
                    x.int_system = dto.SystemGenerated ? 1 : 0;
                });
                db.comment.Add(comment);
                db.SaveChanges();
            }
        }

        /// <summary>
        /// Type 8 comments not written by a sync (int_system other than 1) on the company's orders
        /// of the external system, dated strictly after FetchFrom when given. Id is the order id.
        /// </summary>
        public IEnumerable<IExternalWorkorderCommentUpdatesDtoResult> GetExternalWorkorderCommentsUpdates(IExternalWorkorderCommentUpdatesDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The salesman join is a left join through DefaultIfEmpty. A comment without a
                // matching salesman is still returned, with a null CommentBy. Rows are ordered by
                // comment time, oldest first, and deleted comments are excluded.
                return (from comment in db.comment
                        join workorder in db.Workorder on comment.int_reference equals (int?)workorder.Id
                        join salesman in db.salesman on comment.int_salesman equals (int?)salesman.id into salesmen
                        from salesman in salesmen.DefaultIfEmpty()
                        where comment.int_type == (int)CommentType.Workorder && comment.int_system != 1 && !comment.bit_deleted &&
                              workorder.CompanyId == dto.CompanyId && workorder.ExternalSystem == dto.ExternalSystem &&
                              (dto.FetchFrom == null || comment.time_date > dto.FetchFrom)
                        orderby comment.time_date
                        select new ExternalWorkorderCommentUpdatesDtoResult
                        {
                            // Each comment yields its own row, so an order with several new
                            // comments appears once per comment.
                            Id = workorder.Id,
                            ExternalReference = workorder.ExternalReference,
                            Comment = comment.str_comment,
                            CommentBy = salesman.str_name
                        }).ToList();
            }
        }

        /// <summary>
        /// The newest system-generated (int_system 1) type 8 comment of the order, or null.
        /// </summary>
        public IExternalWorkorderCommentUpdatesDtoResult GetLatestSystemComment(int id)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The filter uses int_reference directly; the workorder join only supplies the
                // external reference. Ties on time_date go to the higher comment id.
                return (from comment in db.comment
                        join workorder in db.Workorder on comment.int_reference equals (int?)workorder.Id
                        join salesman in db.salesman on comment.int_salesman equals (int?)salesman.id into salesmen
                        from salesman in salesmen.DefaultIfEmpty()
                        where comment.int_reference == id && comment.int_type == (int)CommentType.Workorder && comment.int_system == 1 && !comment.bit_deleted
                        orderby comment.time_date descending, comment.id descending
                        select new ExternalWorkorderCommentUpdatesDtoResult
                        {
                            Id = workorder.Id,
                            ExternalReference = workorder.ExternalReference,
                            Comment = comment.str_comment,
                            CommentBy = salesman.str_name
                        }).FirstOrDefault();
            }
        }

        /// <summary>
        /// Lists certified time reports modified strictly after FetchFrom on orders of the given
        /// external system, together with each order's status and reference.
        /// </summary>
        public IEnumerable<ITimeReportDtoResult> GetExternalWorkorderNewTimeReports(IExternalWorkorderNewTimeReportsDto dto)
        {
            const int certifiedStatus = 1;
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The query projects to an anonymous type and switches to AsEnumerable before
                // building results, so Convert.ToInt32 and the enum cast run in memory. LINQ to
                // Entities cannot translate Convert.ToInt32.
                return (from timereport in db.TimeReport
                                join workorder in db.Workorder on timereport.WorkorderId equals workorder.Id
                                where
                                    workorder.ExternalSystem == dto.ExternalSystem &&
                                    timereport.Modified > dto.FetchFrom &&
                                    timereport.Status == certifiedStatus
                                select new
                                {
                                    timereport.Id,
                                    WorkorderId = workorder.Id,
                                    workorder.Status,
                                    workorder.ExternalReference,
                                    timereport.Description,
                                    timereport.Date
                                }).AsEnumerable().Select(x => new TimeReportDtoResult
                                {
                                    Id = x.Id,
                                    WorkorderId = x.WorkorderId,
                                    WorkorderStatus = (WorkorderStatus)Convert.ToInt32(x.Status),
                                    ExternalReference = x.ExternalReference,
                                    Description = x.Description,
                                    Date = x.Date
                                }).ToList();
            }
        }

        /// <summary>
        /// Returns every order of the company and external system, with no date or status filter.
        /// </summary>
        public IEnumerable<IExternalReferenceDtoResult> GetExternalReferences(IExternalReferencesDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.Workorder.Where(x => x.CompanyId == dto.CompanyId && x.ExternalSystem == dto.ExternalSystem)
                    .Select(x => new ExternalReferenceDtoResult
                    {
                        WorkorderId = x.Id,
                        ExternalReference = x.ExternalReference,
                        Status = x.Status
                    }).ToList();
            }
        }

        /// <summary>
        /// Returns the first order in the company with this external reference, or null. No
        /// ordering picks which one is returned among duplicates.
        /// </summary>
        public IExternalReferenceDtoResult GetIdByExtReference(string extRef, int company)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                return db.Workorder.Where(x => x.CompanyId == company & x.ExternalReference == extRef)
                    .Select(x => new ExternalReferenceDtoResult {WorkorderId = x.Id, ExternalReference = x.ExternalReference, Status = x.Status})
                    .FirstOrDefault();
            }
        }

        /// <summary>
        /// Collects resource elements from the object values selected by Custom1 to Custom30. Each
        /// one is attached as a child scheme under the order's top-level scheme: resource type 7,
        /// no start or end, not deleted. For example, a custom value whose object XML holds a
        /// resource with resourcetype 2 and id 15 adds a child scheme of type 2 for resource 15.
        /// </summary>
        private void SetWorkorderResources(Entities db, ZalsaLio.EntityFramework.Workorder workorder)
        {
            var xmlContainerElement = new XElement("root");
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom1", workorder.Custom1));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom2", workorder.Custom2));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom3", workorder.Custom3));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom4", workorder.Custom4));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom5", workorder.Custom5));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom6", workorder.Custom6));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom7", workorder.Custom7));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom8", workorder.Custom8));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom9", workorder.Custom9));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom10", workorder.Custom10));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom11", workorder.Custom11));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom12", workorder.Custom12));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom13", workorder.Custom13));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom14", workorder.Custom14));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom15", workorder.Custom15));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom16", workorder.Custom16));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom17", workorder.Custom17));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom18", workorder.Custom18));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom19", workorder.Custom19));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom20", workorder.Custom20));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom21", workorder.Custom21));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom22", workorder.Custom22));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom23", workorder.Custom23));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom24", workorder.Custom24));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom25", workorder.Custom25));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom26", workorder.Custom26));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom27", workorder.Custom27));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom28", workorder.Custom28));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom29", workorder.Custom29));
            xmlContainerElement.Add(GetXmlFromObjectValue(db, "workorder_custom30", workorder.Custom30));
            // A custom field with no value, or with no matching object value, contributes an empty
            // list. An order with no custom values therefore creates no schemes.
            var resourceElements = xmlContainerElement.Descendants("resource");
            foreach (XElement resourceElement in resourceElements)
            {
                // A missing attribute gives -1, as does any value that ToInt turns into -1. The
                // resource is used only when both numbers are 0 or more.
                int resourceType = resourceElement.Attribute("resourcetype")?.Value.ToInt(-1) ?? -1;
                int resourceId = resourceElement.Attribute("id")?.Value.ToInt(-1) ?? -1;
                if (resourceType >= 0 && resourceId >= 0)
                {
                    const int workorderResourceType = 7;
                    // The top-level scheme is looked up in the database on each pass. The one
                    // saved for the first resource is found and reused for the next.
                    var workorderScheme = db.scheme.FirstOrDefault(x =>
                            x.int_resource == workorder.Id && x.int_resourcetype == workorderResourceType &&
                            x.time_start == null && x.time_end == null && x.int_deleted != 1) ??
                                          workorder.CreateScheme(null);
                    // A new top-level scheme is saved at once, replacing its id of 0, before any
                    // child scheme is made from it.
                    if (workorderScheme.id == 0)
                    {
                        db.Entry(workorderScheme).State = EntityState.Added;
                        db.SaveChanges();
                    }

                    // Nothing checks for an existing child with the same type and resource. The
                    // same resource named in two custom fields adds two child schemes.
                    var resourceScheme = workorderScheme.CreateScheme(scheme =>
                    {
                        scheme.int_resourcetype = resourceType;
                        scheme.int_resource = resourceId;
                    });
                    db.Entry(resourceScheme).State = EntityState.Added;
                    db.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Copies the children of the project's scheme (resource type 9) to the order's own
        /// top-level scheme. It returns without writing when the project, the project scheme, or
        /// any non-deleted child is missing.
        /// </summary>
        private void SetProjectDefaultResources(Entities db, ZalsaLio.EntityFramework.Workorder workorder)
        {
            const int projectResourceType = 9;
            var project = db.project.FirstOrDefault(x => x.int_project0 == workorder.Project0 &&
                                                         x.int_project1 == workorder.Project1 &&
                                                         x.int_project2 == workorder.Project2 &&
                                                         x.int_company == workorder.CompanyId);
            if (project == null)
            {
                return;
            }

            var projectScheme = db.scheme.FirstOrDefault(x =>
                x.int_resource == project.id && x.int_resourcetype == projectResourceType && x.time_start == null && x.time_end == null &&
                x.int_deleted != 1);
            if (projectScheme == null)
            {
                return;
            }

            var projectResources = db.scheme.Where(x => x.int_parent == projectScheme.id && x.int_deleted != 1)
                .ToList();
            if (!projectResources.Any())
            {
                return;
            }

            const int workorderResourceType = 7;
            // Uses the same lookup-or-create as SetWorkorderResources, so a scheme that method
            // already made for this order is reused here.
            var workorderScheme = db.scheme.FirstOrDefault(x =>
                    x.int_resource == workorder.Id && x.int_resourcetype == workorderResourceType &&
                    x.time_start == null && x.time_end == null && x.int_deleted != 1) ??
                                  workorder.CreateScheme(null);
            if (workorderScheme.id == 0)
            {
                db.Entry(workorderScheme).State = EntityState.Added;
                db.SaveChanges();
            }

            // Only resource and resource type are copied from each project child, with no check
            // against children added from custom fields. The new rows are saved together below.
            foreach (var projectResource in projectResources)
            {
                db.scheme.Add(workorderScheme.CreateScheme(properies =>
                {
                    properies.int_resource = projectResource.int_resource;
                    properies.int_resourcetype = projectResource.int_resourcetype;
                }));
            }

            db.SaveChanges();
        }

        /// <summary>
        /// Returns the resource elements of the object value numbered value under the object
        /// property named propertyName. It returns an empty list when value is null, when the
        /// property or object value does not exist, or when its XML is empty.
        /// </summary>
        private IEnumerable<XElement> GetXmlFromObjectValue(Entities db, string propertyName, int? value)
        {
            if (!value.HasValue)
            {
                return new List<XElement>();
            }

            int? objectPropertyId = db.object_property.FirstOrDefault(x => x.str_name == propertyName)?.id;
            if (!objectPropertyId.HasValue)
            {
                return new List<XElement>();
            }

            var objectValue = db.object_value.FirstOrDefault(x => x.int_property == objectPropertyId && x.int_no == value.Value);
            if (string.IsNullOrEmpty(objectValue?.str_xmldata))
            {
                return new List<XElement>();
            }

            // The stored XML is wrapped in a root element because it may hold several sibling
            // elements, and XDocument.Parse rejects that without a single root. Malformed XML
            // throws here. Descendants returns resource elements at any depth.
            return XDocument.Parse("<root>" + $"{objectValue.str_xmldata}" + "</root>").Descendants("resource");
        }

        /// <summary>
        /// Writes an ExternalSync row carrying the order's view serialised as XML. The row is
        /// already marked as executed and completed, with one attempt and int_noretry 0. Object
        /// type 7 and task 0 are stored as given. Nothing is written when the view has no row for
        /// the order.
        /// </summary>
        private static void CreateExternalSyncExportPost(Entities db, ZalsaLio.EntityFramework.Workorder workorder)
        {
            var workorderView = db.workorderview.FirstOrDefault(x => x.id == workorder.Id);
            if (workorderView == null)
            {
                return;
            }

            var xml = workorderView.ToXml();
            StringBuilder xmlBuilder = new StringBuilder();
            // Each direct child of the serialised root becomes one line of text in str_data.
            foreach (var elementItem in xml.Root.Elements().ToList())
            {
                // Removes an xsi:nil attribute followed by its namespace declaration only when the
                // text matches exactly, including the spaces on both sides. Any other form of the
                // same attributes stays in place.
                string element = elementItem.ToString().Replace(" xsi:nil=\"true\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" ", String.Empty);
                if (element.EndsWith("/>"))
                {
                    // A self-closing element is rewritten as an open and close pair. "<str_city/>"
                    // (length 11) gives Substring(0, 9) "<str_city" + "></" + Substring(1, 8)
                    // "str_city" + ">", which is "<str_city></str_city>".
                    element = element.Substring(0, element.Length - 2) + "></" + element.Substring(1, element.Length - 3) + ">";
                }

                xmlBuilder.AppendLine(element);
            }

            // WriteBackId holds the view id as text. The execution and completion times are both
            // set to the creation time.
            var externalSync = new ExternalSync
            {
                int_company = workorderView.int_company,
                int_objecttype = 7,
                int_task = 0,
                str_data = xmlBuilder.ToString(),
                time_created = DateTime.Now,
                str_updateid = null,
                //Set salesman to system
                int_salesman = db.salesman.FirstOrDefault(x => x.str_username == "system")?.id,
                WriteBackId = workorderView.id.ToString(),
                int_noretry = 0,
                time_executed = DateTime.Now,
                int_attempts = 1,
                time_completed = DateTime.Now,
                str_debugdata = $"Automatisk skapad synkpost som aldrig kommer köras"
            };
            db.Entry(externalSync).State = EntityState.Added;
            db.SaveChanges();
        }

        /// <summary>
        /// Sets the order's external system and reference, saves, then writes an export sync post.
        /// An unknown id does nothing.
        /// </summary>
        public void SetExternalData(int workorderId, string externalSystem, string externalReference)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var workorder = db.Workorder.FirstOrDefault(w => w.Id == workorderId);
                if (workorder == null)
                {
                    return;
                }

                workorder.ExternalSystem = externalSystem;
                workorder.ExternalReference = externalReference;
                // The save must come before CreateExternalSyncExportPost, because that method
                // queries workorderview and must see the new values.
                db.Entry(workorder).State = EntityState.Modified;
                db.SaveChanges();
                CreateExternalSyncExportPost(db, workorder);
            }
        }

        /// <summary>
        /// Sends a GET request to a page under SystemBaseUrl with the order id and ignores the
        /// response. Any exception, such as a network error, is caught, and its message and stack
        /// trace are logged at information level. Import therefore continues and still reports
        /// success.
        /// </summary>
        private void UpdatePrices(ZalsaLio.EntityFramework.Workorder workorder)
        {
            try
            {
                WebClient wc = new WebClient();
                wc.DownloadString($"{_systemOptions.SystemBaseUrl}/edinote_priceupdate.asp?int_workorder={workorder.Id}");
            }
            catch (Exception ex)
            {
                _logger.LogInformation(ex.Message);
                _logger.LogInformation(ex.StackTrace);
            }
        }

        /// <summary>
        /// Adds a fixed initial comment to a new order, attributed to the user named "system" when
        /// one exists. Its int_system 1 keeps it out of GetExternalWorkorderCommentsUpdates.
        /// </summary>
        private static void CreateComment(Entities db, ZalsaLio.EntityFramework.Workorder workorder)
        {
            var systemSalemanId = db.salesman.FirstOrDefault(x => x.str_username == "system")?.id;
            var comment = workorder.CreateComment(x =>
            {
                x.str_comment = "Nyinkommen";
                x.int_salesman = systemSalemanId;
                x.int_system = 1;
            });
            db.comment.Add(comment);
            db.SaveChanges();
        }

        /// <summary>
        /// Returns the ids of the company's orders whose status is not Completed, PartiallyInvoiced
        /// or Locked. The status list reaches the query as a Contains filter, and the cancellation
        /// token is passed to ToListAsync.
        /// </summary>
        public async Task<List<int>> ListAllOpenNumbers(int companyId, CancellationToken cancellationToken)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var omitStatuses = new List<WorkorderStatus>
                {
                    WorkorderStatus.Completed,
                    WorkorderStatus.PartiallyInvoiced,
                    WorkorderStatus.Locked
                };
                // The await sits inside the using block, so the context stays open until the list
                // has been read.
                return await db.Workorder
                    .Where(w => w.CompanyId == companyId)
                    .Where(w => !omitStatuses.Contains(w.Status))
                    .Select(w => w.Id)
                    .ToListAsync(cancellationToken);
            }
        }
    }
}
