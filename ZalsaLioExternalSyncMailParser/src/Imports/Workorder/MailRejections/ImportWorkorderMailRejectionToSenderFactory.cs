/*
 * Builds the rejection mail returned to the person who sent a workorder mail that could not be
 * interpreted. The factory reads the body text, subject and sender from the raw mail bytes and
 * passes them, with the bytes, to a new provider. The provider's CreateMail builds a plain-layout
 * message that asks the sender to contact support and quotes the HTML-encoded body text. It
 * returns the message as an ImportEmailLog with a fixed subject, addressed to the sender.
 */
using System.Linq;
using System.Web;
using Melroro.Tools.Email;
using ZalsaLio.ExternalSync.MailParser.Interfaces;
using Serilog;
using ZalsaLio.Core.Services.MailRejection;
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder.MailRejections
{
    public class ImportWorkorderMailRejectionToSenderFactory : IMailRejectionFactory
    {
        private readonly IMailReader _mailReader;

        public ImportWorkorderMailRejectionToSenderFactory(IMailReader mailReader)
        {
            _mailReader = mailReader;
        }

        public IMailRejectionProvider Create(byte[] mailData)
        {
            // All three values are read from the same byte array, so the reader must accept being
            // called more than once on one message.
            var bodyText = _mailReader.GetBodyText(mailData);
            var subject = _mailReader.GetSubject(mailData);
            var sender = _mailReader.GetSender(mailData);

            return new ImportWorkorderMailRejectionToSender(bodyText, subject, sender, mailData);
        }
    }

    public class ImportWorkorderMailRejectionToSender : IMailRejectionProvider
    {
        private readonly string _originalText;
        private readonly string _originalSubject;
        private readonly string _sender;
        private readonly byte[] _originalData;

        public ImportWorkorderMailRejectionToSender(string originalText, string originalSubject, string sender, byte[] originalData)
        {
            _originalText = originalText;
            _originalSubject = originalSubject;
            _sender = sender;
            _originalData = originalData;
        }

        public ImportEmailLog CreateMail()
        {
            Log.Information("Create rjection mail to " + _sender);
            var emailContent = new EmailBuilder(Melroro.Tools.Email.Enums.Layouts.Plain)
                .AddParagraph("Vi kunde inte tolka texten i e-postmeddelandet för att skapa en arbetsorder.")
                .AddParagraph("Kontakta support@helpdesk.example om denna text skall tolkas som en arbetsorder:")
                .AddParagraph(HttpUtility.HtmlEncode(_originalText))
                .Build();

            var importEmaillog = new ImportEmailLog
            {
                Subject = "Felaktigt format för att kunna importera arbetsorder",
                Html = emailContent.Html,
                CleanText = emailContent.CleanText,
            };

            // The attachments are those of the built rejection content, not the files attached to
            // the original mail.
            importEmaillog.AddAttachments(emailContent.Attachments.Select(x => new ImportEmailLog.Attachment
            {
                Cid = x.Cid,
                ContentType = x.ContentType,
                Data = x.Data,
                FileName = x.FileName
            }).ToArray());

            // The reply goes to whatever address GetSender returned for the original mail.
            importEmaillog.AddReceivers(_sender);

            return importEmaillog;
        }
    }
}
