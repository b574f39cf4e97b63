/*
 * Queues an alert email about customer and service pairs with no matching workorder by writing it
 * into the email_log tables rather than sending it. Receivers are fixed at construction. The email
 * row is saved as a draft first, then its attachments and one receiver row per address are saved
 * against its id, and only after that is the draft flag cleared.
 */
using ZalsaLio.EntityFramework;
using Melroro.Tools.Email;
using Melroro.Tools.Email.Templates.Components;
using Melroro.Tools.Email.Models;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{

    public class MissingWorkorderAlarm
    {
        private readonly string[] _receivers;

        public MissingWorkorderAlarm(string[] receivers)
        {
            _receivers = receivers;
        }

        public void CreateEmailWithErrors(List<WorkorderValidationError> errors, Entities db)
        {
            // An empty error list writes nothing to the database.
            if (!errors.Any())
                return;

            var emailBuilder = new EmailBuilder();
            emailBuilder.AddHeader1("ContractId kunde ej matchas mot en arbetsorder");
            emailBuilder.AddParagraph("Följande kunder/produkter kunde ej matchas mot en arbetsorder i Melroro. Byt ut ContractId i Also mot ett arbetsorder Id från Melroro");
            // One table row per error, with the company under "Kund" and the service name under
            // "Produkt".
            emailBuilder.AddTemplate(new TableTemplate(new Table()
                {
                    Header = new string[] { "Kund", "Produkt" },
                    Rows = errors.Select(x => new string[] { x.Company, x.ServiceName })
                }));
            var emailResult = emailBuilder.Build();

            var email = new email_log
            {
                str_from = "no-reply@mailer.example",
                str_subject = "Fel vid Also import till Melroro",
                str_html = emailResult.Html,
                str_text = emailResult.CleanText,
                time_created = System.DateTime.Now,
                time_modified = System.DateTime.Now,
                int_draft_state = true
            };

            db.Entry(email).State = System.Data.Entity.EntityState.Added;
            // Saved here so that email.id is available for the attachment and receiver rows.
            db.SaveChanges();
            foreach (var attachment in emailResult.Attachments)
            {
                var blob = new email_log_attachment
                {
                    bin_data = attachment.Data,
                    int_email_log_id = email.id,
                    str_cid = attachment.Cid,
                    str_contenttype = attachment.ContentType,
                    str_filename = attachment.FileName
                };
                db.Entry(blob).State = System.Data.Entity.EntityState.Added;
                db.SaveChanges();
            }
            // Each entry from the split parameter gets a row, including an empty string left by a
            // trailing semicolon.
            foreach (var receiver in _receivers)
            {
                var recipient = new email_log_receiver
                {
                    int_email_log_id = email.id,
                    int_status = 0,
                    str_receiver = receiver,
                    time_modified = System.DateTime.Now,
                    int_receiver_type = 0
                };
                db.Entry(recipient).State = System.Data.Entity.EntityState.Added;
                db.SaveChanges();
            }

            // Cleared last, after every related row is saved.
            email.int_draft_state = false;
            db.Entry(email).State = System.Data.Entity.EntityState.Modified;
            db.SaveChanges();
        }
    }
}
