/*
 * Contract for reading the body text, sender, subject and attachments from raw mail bytes; each
 * call takes the whole message.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.MailParser.Interfaces
{
    public interface IMailReader
    {
        string GetBodyText(byte[] mailBytes);
        string GetSender(byte[] mailBytes);
        string GetSubject(byte[] mailBytes);
        IEnumerable<IAttachment> GetAttachments(byte[] mailBytes);
    }
}
