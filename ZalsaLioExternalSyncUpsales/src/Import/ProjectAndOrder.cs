/*
 * Imports new orders from a remote order system into the local database as a linked project,
 * workorder, pre-invoice lines and an outbound sync record, then copies the order's attached files
 * to a file store. Run drives the whole import inside one database context: it fetches orders
 * changed since the last sync, keeps only those the comparer reports as added, and builds a
 * project/workorder pair for each from the order's custom fields. The private helpers derive the
 * project number parts, pull custom values by field id, and compose note and comment text. Each
 * order is saved in several SaveChanges steps, so orders completed before a failure stay
 * committed, while the catch block only records the error and leaves time_sync unchanged.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.Object.ToXml;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Common;
using ZalsaLio.EntityFramework.Comparing;
using ZalsaLio.EntityFramework.Extensions;
using ZalsaLio.EntityFramework.Mapping;
using ZalsaLio.ExternalSync.Upsales.Enums;
using ZalsaLio.ExternalSync.Upsales.Models;
using ZalsaLio.ExternalSync.Upsales.Models.Response.Account;
using ZalsaLio.ExternalSync.Upsales.Models.Response.File;
using ZalsaLio.ExternalSync.Upsales.Models.Response.Order;
using ZalsaLio.ValbeTra.IntegrationHelper.Extensions.Webclient;
using Serilog;
using File = ZalsaLio.ExternalSync.Upsales.Models.File;
using ZalsaLio.ValbeTra.IntegrationHelper.v1;
using System.Xml.Linq;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.Upsales.Import {
    public class ProjectAndOrder {
        /// <summary>
        /// Sentinel for a project1 that could not be parsed. It is also the fallback text passed to
        /// GetCustomValue, so a missing prefix field parses back to this value, and Run then skips
        /// that order before anything is saved.
        /// </summary>
        private const int DEFAULT_PROJECT1 = -666;

        /// <summary>
        /// Names of the object properties whose values Run loads into the CustomValueMap. The 36
        /// names are nine numeric and nine text slots for workorders, then the same for projects.
        /// Each name is looked up again by exact string in the FindValue/GetModelValue calls, so
        /// renaming one here without renaming it there drops that field.
        /// </summary>
        private static readonly List<string> CustomFields = new List<string> {
            "workorder_custom1",
            "workorder_custom2",
            "workorder_custom3",
            "workorder_custom4",
            "workorder_custom5",
            "workorder_custom6",
            "workorder_custom7",
            "workorder_custom8",
            "workorder_custom9",
            "workorder_customtext1",
            "workorder_customtext2",
            "workorder_customtext3",
            "workorder_customtext4",
            "workorder_customtext5",
            "workorder_customtext6",
            "workorder_customtext7",
            "workorder_customtext8",
            "workorder_customtext9",
            "project_custom1",
            "project_custom2",
            "project_custom3",
            "project_custom4",
            "project_custom5",
            "project_custom6",
            "project_custom7",
            "project_custom8",
            "project_custom9",
            "project_customtext1",
            "project_customtext2",
            "project_customtext3",
            "project_customtext4",
            "project_customtext5",
            "project_customtext6",
            "project_customtext7",
            "project_customtext8",
            "project_customtext9"
        };

        /// <summary>
        /// Entry point for one sync configuration. Everything runs on one context, which the catch
        /// block also uses to write the error, so failed pending changes must be detached there
        /// first. Several string parameters of the config carry the file store address, token and
        /// secret, the office field map, the workorder type and the fallback manager id.
        /// </summary>
        public static void Run(string dsn, ExternalSyncConfig syncConfig) {
            using (var db = Entities.ConnectToSqlServer(dsn)) {
                try
                {
                    var melroroIntegrationtUrl = syncConfig.str_parameter5;
                    var melroroIntegrationToken = syncConfig.str_parameter6;
                    var melroroIntegrationSecret = syncConfig.str_parameter9;
                    var fieldMap = syncConfig.str_parameter7;
                    // ToInt is given 0 as its default, and 0 is the value that reaches
                    // workorder.OrderType and the manager fields below.
                    var workorderType = syncConfig.str_parameter10.ToInt(0);
                    var fallbackManagerId = syncConfig.str_parameter11.ToInt(0);

                    var settings = db.meta_setting.ToList();

                    // Load entities
                    var workorders = db.Workorder.Where(x => x.CompanyId == syncConfig.int_company).ToList();
                    // time_sync is set only at the end of a run that completes, so after a failure
                    // or an early return the next run reuses the same lower bound.
                    var lastSyncTime = syncConfig.time_sync;

                    // Load accounts to write cache
                    var accountCache = new Dictionary<int, Account>();

                    // Load upsales objects
                    var orderFilter = new NameValueCollection();

                    // str_parameter3, when set, limits the fetch to one order stage id.
                    if (!string.IsNullOrEmpty(syncConfig.str_parameter3)) {
                        orderFilter.Add("stage.id", syncConfig.str_parameter3);
                    }

                    if (lastSyncTime != null) {
                        // Only the date part of the last sync time is sent, so orders changed
                        // earlier on that same day are fetched again. The comparer's Added set
                        // keeps them from being imported twice.
                        orderFilter.Add("modDate", string.Format("gte:{0:yyyy-MM-dd}", lastSyncTime.Value));
                    }

                    var externalOrders =
                        IntegrationHelper.Instance(syncConfig).GetJson<OrderList>(@"orders/", orderFilter);
                    var orders = externalOrders.data;

                    // Count() is used instead of a property because the order collection is
                    // handled as a plain sequence here.
                    Log.Information(string.Format("Upsales orders found: {0}", orders.Count()));

                    // Compare internal objects with upsales
                    var compareResult = Comparer.CompareList(workorders, orders);

                    // With nothing added, the method returns before the time_sync update at the
                    // end, so the sync time is not advanced on runs that import no orders.
                    if (!compareResult.Added.Any()) {
                        return;
                    }

                    // Map custom fields
                    var customValueMap = new CustomValueMap();

                    #region Create custom field mapping

                    var articleList = db.article.ToList();
                    var articleImportedLinks =
                        db.article_imported_link.Where(x => x.int_company == syncConfig.int_company).ToList();
                    var importedArticles =
                        db.imported_article.Where(x => x.int_company == syncConfig.int_company).ToList();

                    // Defaults
                    var settingList = db.meta_setting.ToList();

                    // Id of the property named "article_unit", or 0 when no such property exists.
                    // With 0 the unit list below is normally empty, and defaultUnit becomes null.
                    var articleUnitPropertyId =
                        (from x in db.object_property where x.str_name == "article_unit" select x)
                            .FirstOrDefault()?.id ??
                        0;

                    var articleUnitList =
                        (from x in db.object_value where x.int_property == articleUnitPropertyId select x).ToList();
                    // The unit whose name is "st", compared without case. It is passed to
                    // PreInvoiceLineManual.Create and used for a line's unit when the row has no
                    // linked article.
                    var defaultUnit = articleUnitList.FirstOrDefault(x => x.str_name.Equals("st", StringComparison.OrdinalIgnoreCase));

                    // Property rows for the names in CustomFields. The value query below is
                    // restricted by the map's PropertyIdList, so PropertyList must be assigned
                    // first.
                    customValueMap.PropertyList =
                        (from x in db.object_property where CustomFields.Contains(x.str_name) select x).ToList();

                    // All values for a custom field
                    customValueMap.ValueList =
                        (from x in db.object_value where customValueMap.PropertyIdList.Contains(x.int_property.Value) select x)
                            .ToList();

                    var officeList = db.office.ToList();

                    // Built once from the configured field map and all offices. It is used per
                    // order to turn the ProjectType custom value into an office id.
                    var officeMatcher = OfficeMatcher.Create(fieldMap, officeList.ToArray());

                    #endregion

                    Log.Information(string.Format("Upsales new orders found: {0} ", compareResult.Added.Count()));

                    // Each added order becomes one project and one workorder that share most
                    // values through chained assignments such as project.x = workorder.Y = value.
                    foreach (var model in compareResult.Added) {
                        // Create an instance of the entity
                        var workorder = Mapping.MapToDbObject(Workorder.Create(null, null), model);

                        // The number parts: project0 is the current two-digit year as an int, so
                        // "07" becomes 7. Project1 is the leading number of the ProjectPrefix3
                        // custom field, so "12 North" gives 12, and a missing or non-numeric value
                        // gives -666.
                        var project = new project {
                            int_company = workorder.CompanyId = syncConfig.int_company,
                            int_project0 = workorder.Project0 = Convert.ToInt32(DateTime.Now.ToString("yy")),
                            int_project1 = workorder.Project1 = ParseProject1(
                                GetCustomValue(model.custom, CustomFieldType.ProjectPrefix3,
                                    DEFAULT_PROJECT1.ToString()), DEFAULT_PROJECT1),

                        };

                        // The next free series number for this year and prefix. It is computed
                        // before the sentinel check below, but nothing is saved for a skipped
                        // order.
                        project.int_project2 = workorder.Project2 =
                            GetNextProject2(db, settings, project.int_project0.Value, project.int_project1.Value);

                        // Set project string
                        project.SetProjectString(settings);
                        workorder.SetProjectString(settings);

                        // An order without a usable numeric prefix is logged and skipped. Neither
                        // entity has been added to the context yet, so nothing is written for it.
                        if (workorder.Project1 == DEFAULT_PROJECT1) {
                            Log.Error("Could not parse out project1 from " + GetCustomValue(model.custom, CustomFieldType.ProjectPrefix3, DEFAULT_PROJECT1.ToString()));
                            continue;
                        }
                            

                        Account account = null;
                        if (model.client != null) {
                            var accountFilter = new NameValueCollection {
                                {"id", model.client.id.ToString()}
                            };

                            // Accounts are cached by client id for the rest of the run. A client
                            // for which the lookup returns no account is not cached, so it is
                            // queried again for each later order of that client.
                            if (accountCache.ContainsKey(model.client.id)) {
                                account = accountCache[model.client.id];
                            }
                            else {
                                var externalAccounts = IntegrationHelper.Instance(syncConfig)
                                    .GetJson<AccountList>(@"accounts/", accountFilter);
                                if (externalAccounts.data.Count > 0) {
                                    accountCache.Add(model.client.id, externalAccounts.data.First());
                                    account = externalAccounts.data.First();
                                }
                            }
                        }

                        workorder.ExternalSystem = "Upsales";

                        // The first salesman matching either the order user's name or email. With
                        // no match, the project manager falls back to the configured id and the
                        // workorder gets no salesman.
                        var salesman = db.salesman.FirstOrDefault(x => x.str_name == model.user.name || x.str_email == model.user.email);

                        project.time_created = workorder.Created = DateTime.Now;
                        project.time_modified = workorder.Modified = DateTime.Now;
                        // Read from the Reserved3 custom field with the current culture. When the
                        // field is absent, the current time's text is parsed, so the date is
                        // today. Text that DateTime.Parse cannot read throws and ends the whole
                        // run in the catch block.
                        project.time_start =
                            DateTime.Parse(GetCustomValue(model.custom, CustomFieldType.Reserved3, DateTime.Now.ToString()))
                                .Date;
                        // The project manager prefers the matched salesman, but the workorder's
                        // ManagerId is always the fallback id.
                        project.int_manager = salesman?.id ?? fallbackManagerId;
                        project.str_city = workorder.City = GetCustomValue(model.custom, CustomFieldType.City, string.Empty);

                        {
                            // Buyer name comes from the order's client and buyer phone from the
                            // fetched account. Both are cut to 50 characters and become empty when
                            // their source is missing.
                            var buyerName = (workorder.BuyerName = model.client?.name?.Truncate(50) ??
                                            string.Empty);
                            project.str_buyername = buyerName;


                            var buyerPhone = (workorder.BuyerPhone = account?.phone?.Truncate(50) ??
                                             string.Empty);
                            project.str_buyerphone = buyerPhone;


                            var invoiceMarking =
                                (workorder.InvoiceMarking = GetCustomValue(model.custom,
                                    CustomFieldType.InvoiceMarking, string.Empty)?.Truncate(50));
                            project.str_invoicemarking = invoiceMarking;

                            // OfficeId is whatever the matcher returns for the ProjectType custom
                            // value, with an empty string when that field is absent.
                            project.int_office = (workorder.OfficeId =
                                officeMatcher.FindOfficeId(GetCustomValue(model.custom,
                                    CustomFieldType.ProjectType, string.Empty)));

                            // The client id is used as the customer number. It also serves as the
                            // key for the imported-customer lookup below.
                            var projectNumber =
                                (workorder.No = model.client?.id.ToString()?.Truncate(50) ??
                                string.Empty);
                            project.str_no = projectNumber;

                            // Price list comes from the customer_default_pricelist setting, and is
                            // empty when that setting is not present.
                            project.str_pricelist = workorder.PriceList =
                                MetaSetting.GetSetting(settingList, "customer_default_pricelist", string.Empty);
                            project.int_debitmethod = 0;
                            workorder.SetStatus(WorkorderStatus.ChangePending);
                            workorder.SalesmanId = salesman?.id;
                            workorder.ManagerId = fallbackManagerId;
                            workorder.ContactPerson =
                                (GetCustomValue(model.custom, CustomFieldType.ContactName, string.Empty))
                                ?.Truncate(50);
                            workorder.ContactEmail =
                                (GetCustomValue(model.custom, CustomFieldType.ContactEmail, string.Empty))
                                ?.Truncate(50);
                            workorder.ContactPhone =
                                (GetCustomValue(model.custom, CustomFieldType.ContactPhone, string.Empty))
                                ?.Truncate(50);
                            workorder.WorkingSite =
                                (GetCustomValue(model.custom, CustomFieldType.WorkingSite, string.Empty))
                                ?.Truncate(255);
                            workorder.OrderType = workorderType;
                            workorder.Description = GetCustomValue(model.custom,
                                CustomFieldType.WorkorderDescription, string.Empty);
                            // Workorder start uses the Reserved6 field while the project start
                            // uses Reserved3, with the same parsing and fallback to today.
                            workorder.Start =
                                DateTime.Parse(GetCustomValue(model.custom, CustomFieldType.Reserved6,
                                        DateTime.Now.ToString()))
                                    .Date;
                            workorder.DebitMethod = 0;

                            // The numeric custom slots take FindValue's result for the matching
                            // property name. The text slots further down take the raw model value
                            // through GetModelValue, cut to 255 characters.
                            workorder.Custom1 = customValueMap.FindValue<Order>("upsales", "workorder_custom1", model);
                            workorder.Custom2 = customValueMap.FindValue<Order>("upsales", "workorder_custom2", model);
                            workorder.Custom3 = customValueMap.FindValue<Order>("upsales", "workorder_custom3", model);
                            workorder.Custom4 = customValueMap.FindValue<Order>("upsales", "workorder_custom4", model);
                            workorder.Custom5 = customValueMap.FindValue<Order>("upsales", "workorder_custom5", model);
                            workorder.Custom6 = customValueMap.FindValue<Order>("upsales", "workorder_custom6", model);
                            workorder.Custom7 = customValueMap.FindValue<Order>("upsales", "workorder_custom7", model);
                            workorder.Custom8 = customValueMap.FindValue<Order>("upsales", "workorder_custom8", model);
                            workorder.Custom9 = customValueMap.FindValue<Order>("upsales", "workorder_custom9", model);

                            workorder.CustomText1 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext1", model)?.Truncate(255);
                            workorder.CustomText2 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext2", model)?.Truncate(255);
                            workorder.CustomText3 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext3", model)?.Truncate(255);
                            workorder.CustomText4 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext4", model)?.Truncate(255);
                            workorder.CustomText5 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext5", model)?.Truncate(255);
                            workorder.CustomText6 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext6", model)?.Truncate(255);
                            workorder.CustomText7 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext7", model)?.Truncate(255);
                            workorder.CustomText8 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext8", model)?.Truncate(255);
                            workorder.CustomText9 = customValueMap
                                .GetModelValue<Order>("upsales", "workorder_customtext9", model)?.Truncate(255);

                            // Begin setting properties
                            project.int_status = 1;
                            // Notes and comment are composed from several custom fields by
                            // GetProjectNotes and GetProjectComment.
                            project.str_notes = GetProjectNotes(model);
                            project.str_comment = GetProjectComment(model);
                            // The project's working site holds the order description shortened to
                            // 50 characters. A trailing number segment is kept when possible.
                            project.str_workingsite = TruncateDescription(model.description);
                            project.int_custom1 = customValueMap.FindValue<Order>("upsales", "project_custom1", model);
                            project.int_custom2 = customValueMap.FindValue<Order>("upsales", "project_custom2", model);
                            project.int_custom3 = customValueMap.FindValue<Order>("upsales", "project_custom3", model);
                            project.int_custom4 = customValueMap.FindValue<Order>("upsales", "project_custom4", model);
                            project.int_custom5 = customValueMap.FindValue<Order>("upsales", "project_custom5", model);
                            project.int_custom6 = customValueMap.FindValue<Order>("upsales", "project_custom6", model);
                            project.int_custom7 = customValueMap.FindValue<Order>("upsales", "project_custom7", model);
                            project.int_custom8 = customValueMap.FindValue<Order>("upsales", "project_custom8", model);
                            project.int_custom9 = customValueMap.FindValue<Order>("upsales", "project_custom9", model);

                            project.str_customtext1 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext1", model)?.Truncate(255);
                            project.str_customtext2 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext2", model)?.Truncate(255);
                            project.str_customtext3 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext3", model)?.Truncate(255);
                            project.str_customtext4 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext4", model)?.Truncate(255);
                            project.str_customtext5 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext5", model)?.Truncate(255);
                            project.str_customtext6 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext6", model)?.Truncate(255);
                            project.str_customtext7 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext7", model)?.Truncate(255);
                            project.str_customtext8 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext8", model)?.Truncate(255);
                            project.str_customtext9 = customValueMap
                                .GetModelValue<Order>("upsales", "project_customtext9", model)?.Truncate(255);

                            // Get imported customer
                            if (!string.IsNullOrEmpty(workorder.No)) {
                                // A matching imported customer for this company replaces the
                                // invoice and corporate details on both objects. Without a match
                                // those fields keep whatever the mapping or defaults gave them.
                                var importedCustomer =
                                    db.imported_customer.FirstOrDefault(
                                        x => x.str_no == workorder.No && x.int_company == syncConfig.int_company);

                                if (importedCustomer != null) {
                                    project.str_no = workorder.No = importedCustomer.str_no;
                                    project.str_corporateno =
                                        workorder.CorporateNumber = importedCustomer.str_corporateno;
                                    project.str_assigner = workorder.Assigner = importedCustomer.str_assigner;
                                    project.str_invoice_address1 = workorder.InvoiceAddress1 =
                                        importedCustomer.str_invoice_address1;
                                    project.str_invoice_address2 = workorder.InvoiceAddress2 =
                                        importedCustomer.str_invoice_address2;
                                    project.str_invoice_city = workorder.InvoiceCity =
                                        importedCustomer.str_invoice_city;
                                    project.str_invoice_email = workorder.InvoiceEmail =
                                        importedCustomer.str_invoice_email;
                                    project.str_invoice_fax = workorder.InvoiceFax = importedCustomer.str_invoice_fax;
                                    project.str_invoice_mobile = workorder.InvoiceMobile =
                                        importedCustomer.str_invoice_mobile;
                                    project.str_invoice_name = workorder.InvoiceName =
                                        importedCustomer.str_invoice_name;
                                    project.str_invoice_phone = workorder.InvoicePhone =
                                        importedCustomer.str_invoice_phone;
                                    // Postcode is cut to 10 characters, while the other copied
                                    // fields are taken as stored.
                                    project.str_invoice_postcode = workorder.InvoicePostCode =
                                        importedCustomer.str_invoice_postcode?.Truncate(10);
                                }
                            }

                            // The InvoiceName custom field wins. When it is absent, the imported
                            // customer's invoice name stays, which may be null. Either way the
                            // value is cut to 50 characters.
                            var invoiceName =
                                (workorder.InvoiceName = (GetCustomValue(model.custom,
                                    CustomFieldType.InvoiceName, project.str_invoice_name)?.Truncate(50)));
                            project.str_invoice_name = invoiceName;

                            workorders.Add(workorder);

                            // Saving here makes the database-assigned project and workorder ids
                            // available. The order rows, the projectview lookup, WriteBackId and
                            // the file paths below all use them.
                            db.Entry(workorder).State = System.Data.Entity.EntityState.Added;
                            db.Entry(project).State = System.Data.Entity.EntityState.Added;
                            db.SaveChanges();

                            // Each order row becomes one pre-invoice line on the workorder and is
                            // saved on its own. A failure on a later row leaves earlier rows and
                            // the project already committed.
                            foreach (var orderRow in model.orderRow) {
                                // Rows are linked to local articles through the imported-article
                                // link whose imported number equals the row's product id as text.
                                var articleImportedLink = articleImportedLinks.FirstOrDefault(x =>
                                    x.str_imported_articleno == orderRow.productId.ToString() &&
                                    x.int_company == syncConfig.int_company);
                                var article = articleImportedLink != null
                                    ? articleList.FirstOrDefault(x => x.id == articleImportedLink.int_article)
                                    : null;
                                var importedArticle = articleImportedLink != null
                                    ? importedArticles.FirstOrDefault(x =>
                                        x.int_company == articleImportedLink.int_company &&
                                        x.str_no == articleImportedLink.str_imported_articleno)
                                    : null;

                                // The callback fills the line. Unit and purchase price prefer the
                                // linked article. The purchase price then falls back to the row's
                                // purchaseCost and finally 0, and the unit falls back to the
                                // default unit's number.
                                var preInvoiceBaseObject = PreInvoiceLineManual.Create(workorder, article, defaultUnit, (p =>
                                {
                                    p.time_date = model.date;
                                    p.str_article_no = orderRow.productId.ToString();
                                    p.str_name = orderRow.product.name;
                                    // Quantity, price and discount are converted to decimal, so a
                                    // missing row has already failed on the loop above rather than
                                    // here.
                                    p.dec_quantity = Convert.ToDecimal(orderRow.quantity);
                                    p.int_unit = article?.int_unit ?? defaultUnit?.int_no;
                                    p.dec_pricebuy = article?.dec_pricebuy ?? orderRow.purchaseCost ?? 0m;
                                    p.dec_price = Convert.ToDecimal(orderRow.price);
                                    p.dec_discount = Convert.ToDecimal(orderRow.discount);
                                    p.int_exclude = 0;
                                    p.int_flags = 0;
                                    p.int_nocost = 1;
                                    p.int_summaryextra = 0;
                                    p.int_nodate = 1;
                                    p.int_producttype = 2;
                                    p.str_imported_articleno = importedArticle?.str_no ?? string.Empty;
                                    p.str_imported_name = importedArticle?.str_name ?? string.Empty;
                                }));
                                db.Entry(preInvoiceBaseObject).State =
                                    System.Data.Entity.EntityState.Added;
                                db.SaveChanges();
                            }

                            #region Workorder as XML

                            // The saved project is read back through projectview, and its child
                            // elements are written as one XML element per line to form the sync
                            // payload.
                            var projectView =
                                db.projectview.FirstOrDefault(x => x.id == project.id);
                            var stringBuilder = new StringBuilder();
                            foreach (var element in projectView
                                .ToXml()
                                .Root
                                .Elements()
                                .ToList()) {

                                // Null columns serialize with an xsi:nil attribute and its
                                // namespace declaration. Replacing that exact text, including both
                                // surrounding spaces, turns such an element into a bare
                                // self-closing tag like <Name/>.
                                var cleanElement = element
                                    .ToString()
                                    .Replace(" xsi:nil=\"true\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" ", string.Empty);

                                // Self-closing tags are expanded into an open and close pair. For
                                // "<Name/>" (length 7), the first five characters "<Name" are
                                // followed by "></", then characters 1–4 "Name", then ">", giving
                                // "<Name></Name>".
                                if (cleanElement.EndsWith("/>")) {
                                    cleanElement = string.Concat(
                                        cleanElement.Substring(0, cleanElement.Length - 2),
                                        "></",
                                        cleanElement.Substring(1, cleanElement.Length - 3),
                                        ">");
                                }

                                stringBuilder.AppendLine(cleanElement);
                            }

                            #endregion

                            // Add response data to related object
                            var sync = new ZalsaLio.EntityFramework.ExternalSync {
                                int_company = syncConfig.int_company,
                                str_data = stringBuilder.ToString(),
                                int_objecttype = (int)ExternalSyncObjectType.Project,
                                int_task = 0,
                                time_created = DateTime.Now,
                                int_salesman = db.salesman.FirstOrDefault(x => x.str_username == "system")?.id ??
                                            fallbackManagerId,
                                WriteBackId = project.id.ToString()
                            };

                            // A new outbound record starts with zero attempts and no-retry
                            // cleared.
                            sync.int_noretry = 0;
                            sync.int_attempts = 0;

                            db.Entry(sync).State = System.Data.Entity.EntityState.Added;
                            db.SaveChanges();

                            // Insert files
                            var queryList = new List<string> {
                        "q=" + JsonConvert.SerializeObject(
                            new Upsales.Models.Query {
                                a = @"entity", c = @"eq", v = "Order"
                            }),
                        "q=" + JsonConvert.SerializeObject(
                            new Upsales.Models.Query {
                                a = @"entityId", c = @"eq", v = model.id
                            })
                    };

                            // Files are requested with two JSON query filters, one matching entity
                            // "Order" and one matching this order's id. Each filter is sent as a
                            // separate "q=" parameter.
                            var fileList = IntegrationHelper.Instance(syncConfig)
                                .GetPowerJson<FileList>(@"files/", queryList)
                                .data;

                            Log.Information(string.Format("File count for upsales id {0}: {1}", model.id,
                                fileList.Count));

                            // Add files
                            foreach (var missingFile in fileList) {
                                // All files of a project go into one folder named after the new
                                // project id, so a file name that occurs twice on the order is
                                // uploaded only once.
                                var filePath = $@"project/{project.id}/files/filer";

                                // Existence is checked by file name only. Path.GetFileName drops
                                // any directory part of the remote name, so an already copied file
                                // is not downloaded again.
                                var fileExists = ZalsaLio.ValbeTra.IntegrationHelper.v1.IntegrationHelper.Instance(melroroIntegrationtUrl, melroroIntegrationToken,
                                        melroroIntegrationSecret)
                                    .FileExists(filePath + @"/" +
                                                Path.GetFileName(missingFile.filename));

                                if (!fileExists) {
                                    var fileByteArray =
                                        IntegrationHelper.Instance(syncConfig).DownloadData(@"resources/download/internal/",
                                            missingFile.id);

                                    // The downloaded bytes are wrapped in a MemoryStream and
                                    // uploaded under the remote file's original name and mime
                                    // type.
                                    ZalsaLio.ValbeTra.IntegrationHelper.v1.IntegrationHelper.Instance(melroroIntegrationtUrl, melroroIntegrationToken,
                                            melroroIntegrationSecret)
                                        .UploadFiles($@"project/{project.id}/files/filer", new List<UploadFile> {
                                            new UploadFile {
                                                Filename = missingFile.filename,
                                                ContentType = missingFile.mimetype,
                                                Stream = new MemoryStream(fileByteArray)
                                            }
                                        });
                                }
                            }
                        }
                    }

                    // Update sync log
                    var syncConfigRecord = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        // The sync time is advanced only after every added order has been
                        // processed without an exception.
                        syncConfigRecord.time_sync = DateTime.Now;
                        db.SaveChanges();
                    }
                catch (Exception e) {
                    // Every pending insert or change is detached so the SaveChanges below writes
                    // only the error text and does not retry the failed entities. Data saved
                    // earlier in the run is not rolled back.
                    foreach (var entry in db.ChangeTracker.Entries()
                                 .Where(x => x.State != System.Data.Entity.EntityState.Unchanged).ToList()) {
                        entry.State = System.Data.Entity.EntityState.Detached;
                    }
                    var syncConfigRecord = db.ExternalSyncConfigs.FirstOrDefault(x => x.id == syncConfig.id);
                        // Only the exception message is stored on the config record, and time_sync
                        // stays as it was so the next run covers the same window.
                        syncConfigRecord.str_syncerror = e.Message;
                        Log.Error(e, e.Message);

                        db.SaveChanges();
                    }
                }
        }

        /// <summary>
        /// Shortens text to 50 characters while keeping a trailing numeric segment. For a
        /// 60-character text ending in "-123", the right side is "-123" (4 characters), and the
        /// result is the first 46 characters before the dash plus "-123". Text of exactly 50
        /// characters comes back unchanged, because the left part is taken whole.
        /// </summary>
        public static string TruncateDescription(string description) {
            if (description.Length < 50) {
                return description;
            }

            // Only the last dash is considered, so the kept tail starts at it.
            var lastIndex = description.LastIndexOf('-');
            if (lastIndex == -1) {
                return description.Truncate(50);
            }

            var leftSide = description.Substring(0, lastIndex);
            var rightSide = description.Substring(lastIndex);

            // The character class reads as the range from space to '0' plus the digits, which
            // covers spaces, dashes and digits. Any other tail character falls back to a plain cut
            // at 50.
            if (!System.Text.RegularExpressions.Regex.IsMatch(rightSide, @"^[ -0123456789]*$")) {
                return description.Truncate(50);
            }

            return leftSide.Substring(0, 50 - rightSide.Length) + rightSide;
        }

        /// <summary>
        /// Returns the next series number: the highest existing project2 in the series plus one,
        /// raised to the configured start value if that is larger. For example, a highest value of
        /// 41 with a start of 100 gives 100, and with a start of 10 gives 42. An empty series gives
        /// 1, or the start value.
        /// </summary>
        private static int GetNextProject2(Entities db, List<meta_setting> settings, int project0, int project1) {
            var project2Single = MetaSetting.GetSetting(settings, "project_format_2_single_series", "0");
            var project2Start = 0;

            int currentProject2;

            var format0Length = MetaSetting.GetSetting(settings, "project_format_0_length", "0");
            var withoutDash = MetaSetting.GetSetting(settings, "project_format_without_dash", "1");

            // A single series, or a format with zero year length and no dash, numbers across all
            // years for the same project1. Otherwise the numbering restarts for each project0 and
            // project1 pair.
            if (project2Single == "1" || (format0Length == "0" && withoutDash == "1")) {
                currentProject2 = db.project.Where(x => x.int_project1 == project1)
                                      .Max(x => x.int_project2) ?? 0;
            } else {
                currentProject2 = db.project.Where(x => x.int_project0 == project0 && x.int_project1 == project1)
                                      .Max(x => x.int_project2) ?? 0;
            }

            currentProject2++;

            // The start value setting must hold an integer, because Convert.ToInt32 throws on
            // other text.
            project2Start = Convert.ToInt32(MetaSetting.GetSetting(settings, "project_format_2_start_value", "0"));
            if (project2Start > currentProject2) {
                currentProject2 = project2Start;
            }

            return currentProject2;
        }

        /// <summary>
        /// Keeps the text before the first space and parses it as an int. For example "12 North"
        /// gives 12, while "North 12" or an empty string returns the default.
        /// </summary>
        private static int ParseProject1(string input, int intDefault) {
            if (input.IndexOf(" ", StringComparison.Ordinal) > -1) {
                input = input.Substring(0, input.IndexOf(" ", StringComparison.Ordinal));
            }

            int result;
            if (!int.TryParse(input, out result)) {
                return intDefault;
            }

            return result;
        }

        /// <summary>
        /// Returns the value of the first custom entry with the enum's numeric field id. The
        /// default is returned both when no entry matches and when the matching entry's value is
        /// null.
        /// </summary>
        private static string GetCustomValue(IEnumerable<Custom> modelList, CustomFieldType field, string strDefault) {
            var fieldId = (int)field;

            return modelList.FirstOrDefault(x => x.fieldId == fieldId)?.value ?? strDefault;
        }

        /// <summary>
        /// Returns an empty string when there is no invoice comment. Otherwise the list starts with
        /// a newline element and is joined with newlines, so the text begins with two line breaks
        /// before the heading and the comment.
        /// </summary>
        private static string GetProjectComment(Order model) {
            var comment = new List<string>();

            var fakturaKommentar = GetCustomValue(model.custom, CustomFieldType.FakturaKommentar, string.Empty);
            
            if (string.IsNullOrEmpty(fakturaKommentar))
                return string.Join(Environment.NewLine, comment.ToArray());

            comment.Add(Environment.NewLine);
            comment.Add("Fakturakommentar:");
            comment.Add(fakturaKommentar);

            return string.Join(Environment.NewLine, comment.ToArray());
        }

        /// <summary>
        /// The order's own notes come first, followed by one line for each optional custom field
        /// that is set, all joined with newlines.
        /// </summary>
        private static string GetProjectNotes(Order model) {
            var notes = new List<string> {
                model.notes
            };

            var fastighetsbeteckning = GetCustomValue(model.custom, CustomFieldType.RotFastighet, string.Empty);
            var rotPris = GetCustomValue(model.custom, CustomFieldType.RotPrice, string.Empty);
            var personummer = GetCustomValue(model.custom, CustomFieldType.RotPersonnummer,
                string.Empty);
            var omvandByggmoms = GetCustomValue(model.custom, CustomFieldType.OmvandByggmoms,
                string.Empty);
            var skicka = GetCustomValue(model.custom, CustomFieldType.SkickaInstallationsprotokoll, string.Empty);
            var bv2forkalkyl = GetCustomValue(model.custom, CustomFieldType.BV2Forkalkyl, string.Empty);

            if (!string.IsNullOrEmpty(fastighetsbeteckning)) {
                notes.Add("Fastighetsbeteckning: " + fastighetsbeteckning);
            }

            if (!string.IsNullOrEmpty(personummer)) {
                notes.Add("Personnummer: " + personummer);
            }

            if (!string.IsNullOrEmpty(rotPris)) {
                // A whole-number price is formatted with German group separators, so 25000 becomes
                // "25.000". A value that does not parse as an int is kept as written.
                if (int.TryParse(rotPris, out var rot)) {
                    rotPris = rot.ToString("N0", CultureInfo.GetCultureInfo("de-DE"));
                }
                notes.Add("Att betala efter ROT-avdrag: " + rotPris + " kr");
            }

            // These two lines are added only when the field holds exactly "1". Any other value,
            // including "true", adds nothing.
            if (omvandByggmoms == "1") {
                notes.Add("Omvänd byggmoms.");
            }

            if (skicka == "1") {
                notes.Add("Skicka installationsprotokoll till kund.");
            }

            if (!string.IsNullOrEmpty(bv2forkalkyl)) {
                notes.Add("BV2 Förkalkyl: " + bv2forkalkyl);
            }

            return string.Join(Environment.NewLine, notes.ToArray());
        }
    }
}
