/*
 * Imports one ImportEmailLog record into the e-mail log.
 */
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.Core.Infrastructure.EmailLog
{
    public interface IEmailLogRepository
    {
        void Import(ImportEmailLog importEmailLog);
    }
}
