/*
 * Sends every queued e-mail through Postmark and records the result on its log and receiver rows.
 * Run reads the API key, an optional redirect address and the default sender from meta_setting. It
 * then loads the Waiting receivers, their non-draft e-mails and the attachments, and builds one
 * message per e-mail. A successful send marks the receivers Sent and stores the returned message
 * id, which ReadEmailStatusSync later uses to look up opens and bounces; a failed send marks them
 * Failed and stores the serialized error.
 */
using ZalsaLio.Core.Types;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Postmark.ApiClient;
using ZalsaLio.ExternalSync.Postmark.ApiClient.Models;
using ZalsaLio.ExternalSync.Postmark.Interfaces;
using Serilog;
using System;
using System.Linq;
using EmailStatusTypeEnum = ZalsaLio.Core.Types.Enums.EmailLogStatus;
using EmailReceiverTypeEnum = ZalsaLio.Core.Types.Enums.EmailLogReceiverType;

namespace ZalsaLio.ExternalSync.Postmark.SendEmail
{
    /// <summary>
    /// Sends every Waiting receiver's e-mail. The status changes of each e-mail are written by a
    /// SaveChanges right after that e-mail is handled.
    /// </summary>
    public class SendEmailSync : ISync
    {
        private readonly string _dsn;

        public SendEmailSync(string dsn)
        {
            _dsn = dsn;
        }

        public void Run()
        {
            try
            {
                using (var entities = Entities.ConnectToSqlServer(_dsn))
                {
                    // POSTMARK API
                    string postmarkApiKey = entities.meta_setting.FirstOrDefault(x => x.str_property == "system_postmark_api_key")?.str_value ?? ApiKey.DEFAULT;

                    // FORCE OUTGOING EMAIL
                    var forceOutgoingEmail = entities.meta_setting.FirstOrDefault(x => x.str_property == "force_outgoing_email_to")?.str_value ?? string.Empty;

                    // SYSTEM EMAIL
                    var systemEmail = entities.meta_setting.FirstOrDefault(x => x.str_property == "system_email")?.str_value ?? "noreply@sender.example";

                    // GET EMAILS TO SEND
                    const int waitingStatus = (int)EmailStatusTypeEnum.Waiting;
                    // Receivers without an address are never picked up, so they stay Waiting.
                    var receivers = entities.email_log_receiver.Where(x => x.int_status == waitingStatus && string.IsNullOrEmpty(x.str_receiver) == false).ToList();
                    if (!receivers.Any())
                    {
                        return;
                    }

                    // GET EMAIL CONTENT AND ATTACHMENTS
                    var emailIds = receivers.Select(x => x.int_email_log_id).Distinct();
                    // Draft e-mails are left out, so their receivers stay Waiting and are loaded
                    // again on each run until the draft flag clears. The same happens to receivers
                    // whose e-mail row is missing.
                    var emails = entities.email_log.Where(x => x.int_draft_state == false && emailIds.Contains(x.id)).ToList();

                    // GET ATTACHMENTS
                    var attachments = entities.email_log_attachment.Where(x => emailIds.Contains(x.int_email_log_id)).ToList();

                    // SETUP API CLIENT
                    PostmarkApiClient postmarkApiClient = new PostmarkApiClient(postmarkApiKey, entities.meta_setting.FirstOrDefault(x => x.str_property == "system_postmark_api_url")?.str_value ?? "https://api.postmarkapp.com", 30);

                    foreach (var email in emails)
                    {
                        // Filters the receivers already in memory, so no further query is needed
                        // per e-mail.
                        var receivers4Email = receivers.Where(x => x.int_email_log_id == email.id).ToList();
                        var from = string.IsNullOrWhiteSpace(email.str_from) ? systemEmail : email.str_from.StartsWith("force:", StringComparison.OrdinalIgnoreCase) ? email.str_from.Substring(6) : email.str_from;

                        // Each list joins the addresses of one receiver type with ";". When
                        // force_outgoing_email_to is set, every address is replaced by it: two To
                        // receivers become that address twice. A type with no receivers gives an
                        // empty string.
                        PostmarkMessage message = new PostmarkMessage
                        {
                            To = string.Join(";", receivers4Email.Where(x => x.int_receiver_type == (int)EmailReceiverTypeEnum.To).Select(x => string.IsNullOrEmpty(forceOutgoingEmail) ? x.str_receiver : forceOutgoingEmail)),
                            Bcc = string.Join(";", receivers4Email.Where(x => x.int_receiver_type == (int)EmailReceiverTypeEnum.Bcc).Select(x => string.IsNullOrEmpty(forceOutgoingEmail) ? x.str_receiver : forceOutgoingEmail)),
                            Cc = string.Join(";", receivers4Email.Where(x => x.int_receiver_type == (int)EmailReceiverTypeEnum.Cc).Select(x => string.IsNullOrEmpty(forceOutgoingEmail) ? x.str_receiver : forceOutgoingEmail)),
                            From = from,
                            TrackOpens = true,
                            Subject = email.str_subject,
                            TextBody = email.str_text,
                            HtmlBody = email.str_html,
                        };

                        // ADD ATTACHMENTS
                        foreach (var att in attachments.Where(x => x.int_email_log_id == email.id))
                        {
                            // Attachments are matched to the e-mail by its log id, and the content
                            // id is passed along with the data, file name and content type.
                            message.AddAttachment(att.bin_data, att.str_filename, att.str_contenttype, att.str_cid);
                        }

                        // SEND EMAIL
                        try
                        {
                            // The send is awaited synchronously, so e-mails go out one after
                            // another in the order they were loaded.
                            var messageId = postmarkApiClient.SendMessage(message).GetAwaiter().GetResult();
                            receivers4Email.ForEach(x => x.int_status = (int)EmailStatusTypeEnum.Sent);
                            // The message id returned by Postmark is kept as text on the e-mail so
                            // later status reads can find it.
                            email.str_external_id = messageId.MessageID.ToString();
                            email.time_modified = DateTime.Now;
                            email.time_sent = messageId.SubmittedAt;
                        }
                        catch (Exception ex)
                        {
                            string error = ex.ToMelroroJsonSafe();
                            // A failed send marks every receiver of this e-mail Failed together,
                            // and the error is stored once on the e-mail row.
                            receivers4Email.ForEach(x => x.int_status = (int)EmailStatusTypeEnum.Failed);
                            email.str_error = error;
                            email.time_modified = DateTime.Now;

                            Log.Error(ex, "SendEmailSync: An error occurred sending email ID={emailId}: {message}\n{error}", email.id, ex.Message, error);
                        }

                        foreach (var emailLogReceiver in receivers4Email)
                        {
                            // Marking each entry Modified makes sure SaveChanges writes the new
                            // status.
                            entities.Entry(emailLogReceiver).State = System.Data.Entity.EntityState.Modified;
                        }

                        entities.Entry(email).State = System.Data.Entity.EntityState.Modified;
                        // Saving after each e-mail stores its status before the next one is sent.
                        entities.SaveChanges();
                    }

                    // Each e-mail's status is already stored inside the loop, so mails accepted by
                    // the service earlier in the run keep their status if a later step fails.
                    entities.SaveChanges();
                }
            }
            catch (Exception ex)
            {
                // Failures outside the per-e-mail try, such as loading settings or saving, end
                // this run here and are only logged.
                string error = ex.ToMelroroJsonSafe();
                Log.Error(ex, "SendEmailSync: An error occurred: {message}\n{error}", ex.Message, error);
            }
        }
    }
}
