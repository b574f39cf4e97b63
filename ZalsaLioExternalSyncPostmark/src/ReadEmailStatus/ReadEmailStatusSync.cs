/*
 * Polls Postmark for opens and bounces of e-mails sent in the last seven days and writes the
 * outcome back to their receiver rows. Run opens a context and reads the API key and URL from
 * meta_setting. It then collects each recent e-mail's receivers that are still Sent, keyed by the
 * external message id that SendEmailSync stored. For each e-mail it asks for opens, which turn
 * matching receivers to Read, and then for bounces, which turn them to Failed. Every change is
 * saved as soon as it is made, so work done before a failure stays stored.
 */
using ZalsaLio.Core.Types;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Postmark.ApiClient;
using ZalsaLio.ExternalSync.Postmark.Interfaces;
using Serilog;
using System;
using System.Linq;
using EmailStatusTypeEnum = ZalsaLio.Core.Types.Enums.EmailLogStatus;

namespace ZalsaLio.ExternalSync.Postmark.ReadEmailStatus
{
    public class ReadEmailStatusSync : ISync
    {
        private readonly string _dsn;

        public ReadEmailStatusSync(string dsn)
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

                    // FILTER
                    var createdFilter = DateTime.Now.AddDays(-7);

                    // GET EMAIL RECEIVES
                    const int sendTryStatus = (int)EmailStatusTypeEnum.Sent;
                    // Only Sent receivers with an address count, grouped per e-mail log; the
                    // group's first element carries the group key, so the join links each group to
                    // its own e-mail. For example, three Sent receivers of an e-mail created two
                    // days ago give one entry with that e-mail's external id and all three
                    // receivers, while an e-mail created eight days ago is left out.
                    var mapEmailReceivers = (from emailLogReceiver in entities.email_log_receiver
                                             where emailLogReceiver.int_status == sendTryStatus &&
                                             string.IsNullOrEmpty(emailLogReceiver.str_receiver) == false
                                             group emailLogReceiver by emailLogReceiver.int_email_log_id into emailLogReceivers
                                             join email in entities.email_log on emailLogReceivers.FirstOrDefault().int_email_log_id equals email.id
                                             where email.time_created > createdFilter
                                             select new { MessageId = email.str_external_id, Receivers = emailLogReceivers.ToList() }).ToList();

                    // No recent Sent receivers means no API client is built and no call is made.
                    if (!mapEmailReceivers.Any())
                    {
                        return;
                    }

                    PostmarkApiClient postmarkApiClient = new PostmarkApiClient(postmarkApiKey, entities.meta_setting.FirstOrDefault(x => x.str_property == "system_postmark_api_url")?.str_value ?? "https://api.postmarkapp.com", 30);

                    foreach (var mapEmailReceiver in mapEmailReceivers)
                    {
                        try
                        {
                            //Email status (3 = received)
                            var opens = postmarkApiClient.GetOutboundOpen(mapEmailReceiver.MessageId, 0, mapEmailReceiver.Receivers.Count).GetAwaiter().GetResult();
                            foreach (var open in opens.Opens)
                            {
                                // Addresses are compared with ordinal, case-sensitive equality, so
                                // an open whose recipient differs only in letter case, or is not
                                // among the receivers, changes nothing.
                                var emailReceiver = mapEmailReceiver.Receivers.FirstOrDefault(x => x.str_receiver == open.Recipient);
                                if (emailReceiver != null)
                                {
                                    emailReceiver.int_status = (int)EmailStatusTypeEnum.Read;
                                    emailReceiver.time_modified = DateTime.Now;
                                    entities.Entry(emailReceiver).State = System.Data.Entity.EntityState.Modified;
                                    // Saving here stores this receiver's Read status at once,
                                    // before the rest of the opens are handled.
                                    entities.SaveChanges();
                                }
                            }
                        }
                        catch { }
                        // Bounces have their own try block, so they are checked even when the open
                        // lookup throws. Because they run second, a receiver that both opened and
                        // bounced ends up Failed.
                        try
                        {
                            //Email cancel (1 = error)
                            var bounces = postmarkApiClient.GetBounces(mapEmailReceiver.MessageId).GetAwaiter().GetResult();
                            foreach (var bounce in bounces.Bounces)
                            {
                                var emailReceiver = mapEmailReceiver.Receivers.FirstOrDefault(x => x.str_receiver == bounce.Email);
                                if (emailReceiver != null)
                                {
                                    emailReceiver.int_status = (int)EmailStatusTypeEnum.Failed;
                                    emailReceiver.time_modified = DateTime.Now;
                                    emailReceiver.str_error = bounce.Description;
                                    // The bounce description and type are stored with the receiver
                                    // so the reason for the failure can be seen later.
                                    emailReceiver.int_error_code = bounce.Type;
                                    entities.Entry(emailReceiver).State = System.Data.Entity.EntityState.Modified;
                                    entities.SaveChanges();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            string error = ex.ToMelroroJsonSafe();
                            // The message id in the log shows which e-mail failed; the loop then
                            // goes on to the next e-mail.
                            Log.Error(ex, "ReadEmailStatusSync: email_log.str_external_id: {emailId}: An error occured: {message}\n{error}", mapEmailReceiver.MessageId, ex.Message, error);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Connection or query failures end this run here and are only logged, so the
                // thread loop in Startup keeps calling Run.
                string error = ex.ToMelroroJsonSafe();
                Log.Error(ex, "ReadEmailStatusSync: An error occured: {message}\n{error}", ex.Message, error);
            }
        }
    }
}
