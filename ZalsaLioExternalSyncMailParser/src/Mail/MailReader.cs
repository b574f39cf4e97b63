using System.Collections.Generic;
using System.IO;
using System.Linq;
using MimeKit;
using ZalsaLio.ExternalSync.MailParser.Interfaces;

namespace ZalsaLio.ExternalSync.MailParser.Mail
{
    /// <summary>
    /// Reads a raw MIME mail (as the central mail service gives it) with MimeKit.
    /// </summary>
    public class MailReader : IMailReader
    {
        /// <summary>
        /// The plain text body, else the HTML body, else "".
        /// </summary>
        public string GetBodyText(byte[] mailBytes)
        {
            var message = Load(mailBytes);
            return message.TextBody ?? message.HtmlBody ?? "";
        }

        /// <summary>
        /// The address of the first From mailbox.
        /// </summary>
        public string GetSender(byte[] mailBytes) => Load(mailBytes).From.Mailboxes.FirstOrDefault()?.Address;

        public string GetSubject(byte[] mailBytes) => Load(mailBytes).Subject;

        /// <summary>
        /// The mail's attachments, decoded from their transfer encoding.
        /// </summary>
        public IEnumerable<IAttachment> GetAttachments(byte[] mailBytes)
        {
            return Load(mailBytes).Attachments.OfType<MimePart>().Select(part =>
            {
                using (var stream = new MemoryStream())
                {
                    part.Content.DecodeTo(stream);
                    return new MailAttachment(part.FileName, stream.ToArray(), part.ContentType.MimeType);
                }
            }).ToList();
        }

        private static MimeMessage Load(byte[] mailBytes) => MimeMessage.Load(new MemoryStream(mailBytes));
    }

    public class MailAttachment : IAttachment
    {
        public MailAttachment(string filename, byte[] bytes, string contentType)
        {
            Filename = filename;
            Bytes = bytes;
            ContentType = contentType;
        }

        public string Filename { get; }
        public byte[] Bytes { get; }
        public string ContentType { get; }
    }
}
