/*
 * The single method takes the concrete ImportEmailLog type and returns nothing.
 */
using ZalsaLio.Core.Types.__EmailLog;

namespace ZalsaLio.Core.Services.EmailLog;

public interface IEmailLogService
{
    void Import(ImportEmailLog importEmailLog);
}
