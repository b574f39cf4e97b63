/*
 * Contract for one mail attachment: its file name, raw bytes and content type.
 */
namespace ZalsaLio.ExternalSync.MailParser.Interfaces
{
    public interface IAttachment
    {
        string Filename { get; }
        byte[] Bytes { get; }
        string ContentType { get; }
    }
}
