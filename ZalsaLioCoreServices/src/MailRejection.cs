/*
 * Mail data travels as raw bytes: the service takes them along with any number of factories. Each
 * factory builds a provider from the bytes, and each provider produces an ImportEmailLog.
 */
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.Core.Services.MailRejection;

public interface IMailRejectionService
{
    void SendRejectionMails(byte[] mailData, params IMailRejectionFactory[] factories);
}

public interface IMailRejectionFactory
{
    IMailRejectionProvider Create(byte[] mailData);
}

public interface IMailRejectionProvider
{
    ImportEmailLog CreateMail();
}
