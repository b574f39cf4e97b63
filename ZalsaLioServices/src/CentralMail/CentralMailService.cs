/*
 * Exposes central mailbox operations by passing every call straight to the injected repository.
 * These are listing mails for a system and address set, fetching one mail's raw bytes by id, and
 * marking a mail processed or rejected.
 */
using ZalsaLio.Core.Infrastructure.CentralMail;
using ZalsaLio.Core.Services.CentralMail;

namespace ZalsaLio.Services.CentralMail
{
    public class CentralMailService : ICentralMailService
    {
        private readonly ICentralMailRepository _centralMailRepository;

        public CentralMailService(ICentralMailRepository centralMailRepository)
        {
            _centralMailRepository = centralMailRepository;
        }

        /// <summary>
        /// Both arguments are forwarded unchanged; this method does no parsing or validation of the
        /// system id or the addresses string.
        /// </summary>
        public string[] GetAllMails(string systemId, string mailAddresses)
        {
            return _centralMailRepository.GetAllMails(systemId, mailAddresses);
        }

        public byte[] GetMailBlob(int id)
        {
            return _centralMailRepository.GetMailBlob(id);
        }

        public void SetMailAsProcessed(int id)
        {
            _centralMailRepository.SetMailAsProcessed(id);
        }

        public void SetMailAsRejected(int id)
        {
            _centralMailRepository.SetMailAsRejected(id);
        }
    }
}
