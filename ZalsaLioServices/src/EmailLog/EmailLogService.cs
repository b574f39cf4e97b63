/*
 * Records an email log entry by handing the given ImportEmailLog object unchanged to the injected
 * repository. This service adds no validation or mapping of its own.
 */
using ZalsaLio.Core.Infrastructure.EmailLog;
using ZalsaLio.Core.Services.EmailLog;
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.Services.EmailLog
{
    public class EmailLogService : IEmailLogService
    {
        private readonly IEmailLogRepository _emailLogRepository;

        public EmailLogService(IEmailLogRepository emailLogRepository)
        {
            _emailLogRepository = emailLogRepository;
        }

        public void Import(ImportEmailLog importEmailLog)
        {
            _emailLogRepository.Import(importEmailLog);
        }
    }
}
