/*
 * Builds rejection mails from raw mail data, one per supplied factory. Each mail is stamped with
 * the configured system sender address and handed to the email log service for import.
 */
using ZalsaLio.Core.Types.__EmailLog;
using ZalsaLio.Core.Services.EmailLog;
using ZalsaLio.Core.Services.MailRejection;
using System.Linq;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.Services.MailRejection
{
    public class MailRejectionService : IMailRejectionService
    {

        private readonly IEmailLogService _emailLogService;
        private readonly ISystemOptions _systemOptions; 
        public MailRejectionService(IEmailLogService emailLogService,
            ISystemOptions systemOptions)
        {
            _emailLogService = emailLogService;
            _systemOptions = systemOptions;
        }
        public void SendRejectionMails(byte[] mailData, params IMailRejectionFactory[] factories)
        {
            // Select is deferred, so each factory's Create runs inside the loop, interleaved with
            // the imports. Passing no factories sends nothing.
            var mailRejectionMails = factories
                .Select(x => x.Create(mailData));

            foreach (var mail in mailRejectionMails)
            {
                var emailLog = mail.CreateMail();
                // Set after CreateMail, so any sender chosen by a factory is overwritten by the
                // system address.
                emailLog.From = _systemOptions.SystemMail;
                _emailLogService.Import(emailLog);
            }
        }

    }
}
