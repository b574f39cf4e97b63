/*
 * Stores one imported email in the database as a log row plus attachment and receiver rows. The
 * log row is saved first with its draft flag set, so that its generated id can be written into
 * each child row. A final save clears the flag once all children are stored.
 */
using ZalsaLio.Core.Infrastructure.EmailLog;
using ZalsaLio.EntityFramework;
using System.Data.Entity;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__EmailLog;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Infrastructure.EmailLog
{
    public class EmailLogRepository : IEmailLogRepository
    {
        private readonly ISystemOptions _systemOptions;

        public EmailLogRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void Import(ImportEmailLog importEmailLog)
        {
            // One context is opened per import and disposed at the end, and it covers every save
            // below.
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString)) {
                var emaillog = new email_log {
                    str_from            = importEmailLog.From,
                    str_subject         = importEmailLog.Subject,
                    str_html            = importEmailLog.Html,
                    str_text            = importEmailLog.CleanText,
                    time_created        = System.DateTime.Now,
                    time_modified       = System.DateTime.Now,
                    int_draft_state     = true
                };
                // This first save fills emaillog.id, which the attachment and receiver rows below
                // depend on.
                db.Entry(emaillog).State = EntityState.Added;
                db.SaveChanges();

                // Each child row is saved separately. If a save throws, the rows already saved
                // remain and the log row keeps its draft flag set.
                foreach (var attachment in importEmailLog.Attachments)
                {
                    var at = new email_log_attachment {
                        bin_data        = attachment.Data,
                        int_email_log_id = emaillog.id,
                        str_cid         = attachment.Cid,
                        str_contenttype = attachment.ContentType,
                        str_filename    = attachment.FileName
                    };
                    db.Entry(at).State = EntityState.Added;
                    db.SaveChanges();
                }

                foreach (var receiver in importEmailLog.Receivers)
                {
                    // Every receiver is stored with Waiting status and type To.
                    var rc = new email_log_receiver {   
                        int_email_log_id = emaillog.id,
                        int_status = (int)EmailLogStatus.Waiting,
                        str_receiver = receiver,
                        time_modified = System.DateTime.Now,
                        int_receiver_type = (int)EmailLogReceiverType.To
                    };
                    db.Entry(rc).State = EntityState.Added;
                    db.SaveChanges();
                }
                // Reached only after every child row was saved, so a cleared draft flag means the
                // whole import completed.
                emaillog.int_draft_state = false;
                db.Entry(emaillog).State = EntityState.Modified;
                db.SaveChanges();
            }
        }
    }
}
