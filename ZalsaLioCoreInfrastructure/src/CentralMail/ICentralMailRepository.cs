/*
 * Reads mail entries as strings and blobs by integer id, and marks each id as processed or
 * rejected.
 */
namespace ZalsaLio.Core.Infrastructure.CentralMail
{
    public interface ICentralMailRepository
    {
        string[] GetAllMails(string systemId, string mailAddresses);
        byte[] GetMailBlob(int id);
        void SetMailAsProcessed(int id);
        void SetMailAsRejected(int id);
    }
}
