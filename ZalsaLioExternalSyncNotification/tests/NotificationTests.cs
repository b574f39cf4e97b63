/*
 * An integration test of the comment notification job, run through the container's strategy. A
 * manager, a comment author and a work order are created, with two comments on it: one by the
 * author and one by the manager. The test then checks that exactly one mail goes to the manager
 * and that both comments are flagged as notified.
 */
using System;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Xunit;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.EntityFramework;
using Melroro.Tests;

namespace ZalsaLio.ExternalSync.NotificationOnComment.Tests
{
    public class NotificationTests
    {
        /// <summary>Through the container's strategy (config 421, managers): the manager gets a mail built from the template for a
        /// comment someone else wrote; his own comment is mailed to nobody; both are marked notified.</summary>
        [Fact]
        public void MailsTheManagerAboutOthersCommentsAndMarksAllNotified()
        {
            var services = ProgramServices.Services.Value;
            // One GUID tag is put into the email, site, comments and subject, so the rows of this
            // run can be found among others.
            string tag = Guid.NewGuid().ToString("N");
            var manager = new Salesman { str_name = "Boss", str_email = tag + "@x.se" };
            var author = new Salesman { str_name = "Ann" };
            comment other, own;
            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                db.salesman.Add(manager); db.salesman.Add(author); db.SaveChanges();
                var wo = Workorder.Create(1, x => { x.WorkingSite = "Site " + tag; x.ManagerId = manager.id; });
                db.Workorder.Add(wo); db.SaveChanges();
                other = new comment { int_reference = wo.Id, int_type = 8, int_system = 0, int_salesman = author.id, time_date = DateTime.Now, str_comment = "Hi " + tag };
                own = new comment { int_reference = wo.Id, int_type = 8, int_system = 0, int_salesman = manager.id, time_date = DateTime.Now, str_comment = "Own " + tag };
                db.comment.Add(other); db.comment.Add(own); db.SaveChanges();
            }
            // Config 421 with Created a minute back; Parameter1 is the subject and Parameter7 the
            // body template, whose %%…%% names are filled from the work order, the comment's
            // author and the comment text. For the author's comment this gives "At Site <tag>" and
            // "<author name>: Hi <tag>".
            var config = new Core.Types.__ExternalSync.ExternalSyncConfig { ResourceType = 421, Created = DateTime.Now.AddMinutes(-1), Parameter1 = "Subj " + tag, Parameter3 = "1", Parameter7 = "At %%workorder_workingsite%%\r\n\r\n%%comment_salesman_name%%: %%str_comment%%" };

            Assert.True(services.GetRequiredService<IExternalSyncStrategy>().Create(config).Run().Changes);

            using (var db = Entities.ConnectToSqlServer(ProgramServices.Dsn))
            {
                var mail = db.email_log.Single(x => x.str_subject == "Subj " + tag);
                Assert.Contains("At Site " + tag, mail.str_html);
                Assert.Contains("Ann: Hi " + tag, mail.str_html);
                // Exactly one receiver, the manager, so the manager's own comment produced no
                // mail.
                Assert.Equal(tag + "@x.se", db.email_log_receiver.Single(x => x.int_email_log_id == mail.id).str_receiver);
                // Both comments, mailed or not, end with int_notified_email 1.
                Assert.All(db.comment.Where(x => x.id == other.id || x.id == own.id).ToList(), x => Assert.Equal(1, x.int_notified_email));
            }
        }
    }
}
