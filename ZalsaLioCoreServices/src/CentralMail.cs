/*
 * Lists mails as strings for a system id and an address string, returns a mail's bytes by id and
 * marks an id processed or rejected.
 */
namespace ZalsaLio.Core.Services.CentralMail;

public interface ICentralMailService
{
    string[] GetAllMails(string systemId, string mailAddresses);
    byte[] GetMailBlob(int id);
    void SetMailAsProcessed(int id);
    void SetMailAsRejected(int id);
}
