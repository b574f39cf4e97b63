/*
 * Saves an incoming EDI note with its lines and, when the note could not be tied to the work order
 * or project it refers to, writes a notification email record for a manager. Import looks up the
 * project and work order, lets CreateEdiNote choose what the note is attached to, saves the note
 * and each line, then asks ShouldSendEmail whether to notify and CreateEmail which message to
 * build. The email is stored as an email_log row plus one receiver row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Melroro.Tools.Email;
using Melroro.Tools.Email.Enums;
using Melroro.Tools.Email.Models;
using ZalsaLio.Core.Infrastructure.Edi;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.Edi
{
    using Workorder = ZalsaLio.EntityFramework.Workorder;

    public class EdiRepository : IEdiRepository
    {
        private readonly ISystemOptions _systemOptions;
        public EdiRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }
        /// <summary>
        /// One context serves the whole import and SaveChanges runs after each step, so a failure
        /// partway leaves the note and earlier lines saved.
        /// </summary>
        public IImportEdiDtoResult Import(IImportEdiDto model)
        {
            using (var database = Entities.ConnectToSqlServer(this._systemOptions.DatabaseConnectionString))
            {

                // Either lookup may return null; CreateEdiNote, ShouldSendEmail and CreateEmail
                // all accept null for both.
                var project = database.project.FirstOrDefault(x => x.int_project0 == model.Project0 && x.int_project1 == model.Project1 && x.int_project2 == model.Project2);
                var workorder = database.Workorder.FirstOrDefault(x => x.Id == model.Workorder);
                // int_nocost becomes 0 when the edinote_cost setting is "1", and 1 otherwise,
                // including when the setting is missing.
                var useProjectPriceBuy = (database.meta_setting.FirstOrDefault(x => x.str_property == "edinote_cost")?.str_value == "1") ? 0 : 1;
                var edi = this.CreateEdiNote(workorder,project);
                // The model's header values are set after the note is created, so they are the
                // ones saved.
                edi.int_company = model.Company;
                edi.str_suppliername = model.SupplierName;
                edi.int_supplier = model.Supplier;
                edi.time_date = model.Date;
                edi.str_reference = model.Reference;
                edi.str_ordermarking = model.OrderMarking;
                edi.str_ordernumber = model.OrderNumber;
                database.Entry(edi).State = System.Data.Entity.EntityState.Added;
                // The note is saved before any line is created from it.
                database.SaveChanges();

                foreach (var item in model.Lines)
                {
                    var line = edi.CreateLine(project);
                    line.str_article_no = item.ArticleNo;
                    line.str_name = item.Name;
                    line.dec_quantity = item.Quantity;
                    line.dec_invoicequantity = item.Quantity;
                    line.dec_pricebuy = item.PriceBuy;
                    line.str_unit = item.Unit;
                    line.dec_discount = item.Discount;
                    // Every line of the note gets the same flag.
                    line.int_nocost = useProjectPriceBuy;
                    database.Entry(line).State = System.Data.Entity.EntityState.Added;
                    database.SaveChanges();
                }

                if (this.ShouldSendEmail(edi, workorder, project))
                {
                    var mailRecipient = new Dictionary<string, string>();
                    // With a project, the recipient is its manager from salesman and nothing is
                    // added if none exists; without a project it is the edinote_email setting with
                    // no Manager entry, so the greeting carries no name.
                    if (project != null)
                    {
                        var projectManager = database.salesman.FirstOrDefault(x => x.id == project.int_manager);
                        if (projectManager != null)
                        {
                            mailRecipient.Add("MailAdress", projectManager.str_email);
                            mailRecipient.Add("Manager", projectManager.str_name);
                        }
                    }
                    else
                    {
                        var manager = database.meta_setting.FirstOrDefault(x => x.str_property == "edinote_email")?.str_value;
                        mailRecipient.Add("MailAdress", manager);
                    }

                    // No email record is written when no address was found or it is empty.
                    if (mailRecipient.TryGetValue("MailAdress",out string email) && !string.IsNullOrEmpty(email))
                    {
                        EmailContent email_content = this.CreateEmail( edi, model, workorder, project, mailRecipient).Build();

                        // The log is saved first so its generated id can go on the receiver row;
                        // it stays a draft until that row is saved, then a third save clears the
                        // flag.
                        var mailLog = new email_log();
                        mailLog.str_subject = $"EDI ej kopplad: {model.OrderNumber}";
                        mailLog.str_html = email_content.Html;
                        mailLog.str_text = email_content.CleanText;
                        mailLog.int_draft_state = true;
                        mailLog.time_created = DateTime.Now;
                        mailLog.time_modified = DateTime.Now;
                        // The sender comes from the system_email setting, with a fixed fallback
                        // address.
                        mailLog.str_from = database.meta_setting.FirstOrDefault(x => x.str_property == "system_email")?.str_value ?? "noreply@mailer.example";

                        database.email_log.Add(mailLog);
                        database.SaveChanges();

                        var logReceiver = new email_log_receiver();
                        logReceiver.str_receiver = email;
                        logReceiver.time_modified = DateTime.Now;
                        logReceiver.int_receiver_type = (int)email_log_receiver_types.Regular;
                        logReceiver.int_email_log_id = mailLog.id;
                        database.email_log_receiver.Add(logReceiver);
                        database.SaveChanges();

                        mailLog.int_draft_state = false;
                        database.SaveChanges();
                    }
                }

                return new SuccessfulImportEdiDtoResult(edi);
            }
        }

        /// <summary>
        /// Decides from the saved note and the lookups whether to notify; the first matching branch
        /// wins, and null project parts do not count as 0. Traced for a fallback note (all parts
        /// and int_workorder 0): with a project found the second branch returns true; without one
        /// the third fails because int_workorder is 0, not null, and the fourth returns true, so a
        /// fallback note always leads to an email.
        /// </summary>
        public bool ShouldSendEmail(edinote edi, Workorder workorder, project project)
        {
            int?[] noconnectionSettings = { edi.int_project0, edi.int_project1, edi.int_project2 };
            if (!noconnectionSettings.Contains(0) && edi.int_workorder == null && workorder != null)
            {
                // The note has project parts but no work order, while a work order was found.
                return true;
            }
            else if (noconnectionSettings.All(x => x == 0) && project != null)
            { 
                return true; 
            }
            else if ((project == null && edi.int_workorder != 0 && edi.int_workorder != null) || (edi.int_workorder == null && workorder == null))
            {
                // No project found while the note still names a work order, or neither the note
                // nor the lookup has one.
                return false;
            }
            else if (workorder == null || project == null)
            {
                // At least one lookup failed and no earlier case matched.
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Fills an EmailBuilder with the message for the first case the note falls in.
        /// Descriptions join project name and working site, or work order id and working site,
        /// leaving out an empty site. A missing Manager entry leaves managerName null, so the
        /// greeting has no name.
        /// </summary>
        public EmailBuilder CreateEmail( edinote edi, IImportEdiDto model, Workorder workorder, project project, Dictionary<string,string> mailRecipient)
        {
            var project_description = "";
            if (project != null)
            {
                project_description = !string.IsNullOrEmpty(project?.str_workingsite) ? $"{project?.str_project ?? ""} - {project?.str_workingsite ?? ""}" : project?.str_project ?? "";
            }

            var workorder_description = "";
            if (workorder != null)
            {
                workorder_description = string.IsNullOrEmpty(workorder?.WorkingSite) ? $"{workorder?.Id}" : $"{workorder?.Id} - {workorder?.WorkingSite}";
            }

            mailRecipient.TryGetValue("Manager", out string managerName);
            var supplierName = model?.SupplierName;
            var orderNumber = model?.OrderNumber;
            var orderMarking = model?.OrderMarking;

            var builder = new EmailBuilder(Layouts.Logo);
            // Tested before the status case because both match a note without a work order whose
            // work order exists; a work order with a pre-invoice gets this message instead.
            if (edi.int_workorder == null && workorder != null && workorder.PreInvoiceId > 0)
            {
                this.GetNoWorkorderMatchDueToHasPreinvoice(builder, managerName, supplierName, orderNumber, workorder_description);
            }
            else if (edi.int_workorder == null && workorder != null)
            {
                this.GetNoWorkorderConnectionDueToStatus(builder, managerName, supplierName, orderNumber, workorder_description, project_description);
            }
            else if (edi.int_project0 == 0 && edi.int_project1 == 0 && edi.int_project2 == 0 && edi.int_workorder == 0 && workorder != null && project != null)
            {
                // The all-zero cases split on which lookups succeeded: both, only the project,
                // only the work order, and last neither, which gets the fallback naming the order
                // marking.
                this.GetNoWorkorderNorProjectConnectionDueToStatus(builder, managerName, supplierName, orderNumber, workorder_description, project_description);
            }
            else if (edi.int_project0 == 0 && edi.int_project1 == 0 && edi.int_project2 == 0 && edi.int_workorder == 0 && workorder == null && project != null)
            {
                this.GetNoConnectionNoMatchOnWorkorderNorProjectProjectExists(builder, managerName, supplierName, orderNumber, project_description);
            }
            else if (edi.int_project0 == 0 && edi.int_project1 == 0 && edi.int_project2 == 0 && edi.int_workorder == 0 && workorder != null && project == null)
            {
                this.GetNoConnectionNoMatchOnWorkorderNorProjectWorkorderExists(builder, supplierName, orderNumber, workorder_description);
            }
            else if (edi.int_project0 == 0 && edi.int_project1 == 0 && edi.int_project2 == 0 && edi.int_workorder == 0)
            {
                this.FallBackMessage(builder, supplierName, orderNumber, orderMarking);
            }

            return builder;
        }

        private void GetNoWorkorderConnectionDueToStatus(EmailBuilder builder, string managerName, string supplierName, string orderNumber, string workorderDescription, string projectDescription)
        {
            builder.AddParagraph($"Hej {managerName}");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplas till arbetsorder: {workorderDescription}. <br> Arbetsordern har en ogiltig status.");
            builder.AddParagraph($"Denna EDI har kopplats till projekt: {projectDescription}.");
        }

        private void GetNoWorkorderNorProjectConnectionDueToStatus(EmailBuilder builder, string managerName, string supplierName, string orderNumber, string workorderDescription, string projectDescription)
        {
            builder.AddParagraph($"Hej {managerName}");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplas. <br> Projekt: {projectDescription} och/eller arbetsorder: {workorderDescription} har ogiltig status.");
        }

        private void GetNoConnectionNoMatchOnWorkorderNorProjectWorkorderExists(EmailBuilder builder, string supplierName, string orderNumber, string workorderDescription)
        {
            builder.AddParagraph("Hej");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplas till projekt eller arbetsorder: {workorderDescription}.");
            builder.AddParagraph("Orsaken kan vara ogiltig status för arbetsorder och/eller att referens saknas till projekt");
        }

        private void GetNoConnectionNoMatchOnWorkorderNorProjectProjectExists(EmailBuilder builder, string managerName, string supplierName, string orderNumber, string projectDescription)
        {
            builder.AddParagraph($"Hej {managerName}");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplats mot projekt {projectDescription} eller arbetsorder.");
        }

        private void FallBackMessage(EmailBuilder builder, string supplierName, string orderNumber, string orderMarking)
        {
            builder.AddParagraph("Hej");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplas till ett projekt eller arbetsorder utifrån ordermärkning: {orderMarking}.");
        }

        private void GetNoWorkorderMatchDueToHasPreinvoice(EmailBuilder builder, string managerName, string supplierName, string orderNumber, string workorderdescription)
        {
            builder.AddParagraph($"Hej {managerName}");
            builder.AddParagraph($"EDI från {supplierName} med EDI nummer {orderNumber} har inte kunnat kopplas till arbetsorder {workorderdescription}. <br> Arbetsordern är kopplad till ett faktureringsunderlag.");
        }

        /// <summary>
        /// Picks what the note is attached to: the work order when its status is one of the four
        /// listed and its PreInvoiceId is null or 0, else the project when its int_status is 1 or
        /// 2, else a note with every project part and int_workorder set to 0, which ShouldSendEmail
        /// and CreateEmail treat as unconnected.
        /// </summary>
        public edinote CreateEdiNote(Workorder workorder, project project)
        {
            if (workorder != null && new List<WorkorderStatus?>() { WorkorderStatus.Unplanned, WorkorderStatus.NonStarted, WorkorderStatus.InProgress, WorkorderStatus.Revementing }.Contains(workorder.Status) &&
                (workorder.PreInvoiceId == null || workorder.PreInvoiceId == 0))
            {
                return workorder?.CreateEdiNote(project);
            }

            if (project != null && new List<int?>() { 1, 2 }.Contains(project.int_status))
            {
                return project.CreateEdiNote();
            }

            return edinote.Create(x =>
            {
                x.int_project0 = 0;
                x.int_project1 = 0;
                x.int_project2 = 0;
                x.int_workorder = 0;
            });
        }
    }
}
