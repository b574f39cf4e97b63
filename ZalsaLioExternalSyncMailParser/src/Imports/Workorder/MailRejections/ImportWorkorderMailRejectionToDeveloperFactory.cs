/*
 * Builds the rejection mail sent to a developer when the text of a workorder mail could not be
 * interpreted. The factory is set up once with a mail reader, the pattern, the developer address
 * and a mail id. Its Create method reads only the body text from the raw mail bytes and hands
 * that, with the stored values, to a new provider. The provider's CreateMail then builds a
 * plain-layout message with the mail id, the pattern and the body text, and returns it as an
 * ImportEmailLog addressed to the developer.
 */
using Melroro.Tools.Email;
using ZalsaLio.Core.Services.MailRejection;
using ZalsaLio.Core.Types.__EmailLog;
using ZalsaLio.ExternalSync.MailParser.Interfaces;
using Serilog;
using System.Linq;
using System.Web;

namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder.MailRejections
{
    public class ImportWorkorderMailRejectionToDeveloperFactory : IMailRejectionFactory
    {
        private readonly IMailReader _mailReader;
        private readonly string _pattern;
        private readonly string _developerMail;
        private readonly int _mailId;

        public ImportWorkorderMailRejectionToDeveloperFactory(IMailReader mailReader, string pattern, string developerMail, int mailId)
        {
            _mailReader = mailReader;
            _pattern = pattern;
            _developerMail = developerMail;
            _mailId = mailId;
        }

        /// <summary>
        /// The raw bytes are read once, here. The provider keeps the decoded body text, not the
        /// message bytes.
        /// </summary>
        public IMailRejectionProvider Create(byte[] mailData) => new ImportWorkorderMailRejectionToDeveloper(_mailReader.GetBodyText(mailData), _pattern, _developerMail, _mailId);
    }

    public class ImportWorkorderMailRejectionToDeveloper : IMailRejectionProvider
    {
        private readonly string _originalText;
        private readonly string _pattern;
        private readonly string _developerMail;
        private readonly int _mailId;

        public ImportWorkorderMailRejectionToDeveloper(string originalText, string pattern, string developerMail, int mailId)
        {
            _originalText = originalText;
            _pattern = pattern;
            _developerMail = developerMail;
            _mailId = mailId;
        }

        public ImportEmailLog CreateMail()
        {
            Log.Information("Create rjection mail to " + _developerMail);
            var emailContent = new EmailBuilder(Melroro.Tools.Email.Enums.Layouts.Plain)
                .AddParagraph("Vi kunde inte tolka texten i e-postmeddelandet för att skapa en arbetsorder.")
                .AddParagraph($"Mail Id: {_mailId} ")
                .AddParagraph("Regex pattern: " + HttpUtility.HtmlEncode(_pattern))
                .AddParagraph("Mail text: " + HttpUtility.HtmlEncode(_originalText))
                .Build();

            var importEmaillog = new ImportEmailLog
            {
                Subject = "Felaktigt format för att kunna importera arbetsorder",
                Html = emailContent.Html,
                CleanText = emailContent.CleanText,
            };

            // These attachments come from the built rejection content, not from the mail that
            // failed to parse.
            importEmaillog.AddAttachments(emailContent.Attachments.Select(x => new ImportEmailLog.Attachment
            {
                Cid = x.Cid,
                ContentType = x.ContentType,
                Data = x.Data,
                FileName = x.FileName
            }).ToArray());

            // The developer address is the only receiver added.
            importEmaillog.AddReceivers(_developerMail);

            return importEmaillog;
        }
    }
}
