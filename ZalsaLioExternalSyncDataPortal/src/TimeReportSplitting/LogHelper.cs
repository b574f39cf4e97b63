/*
 * Static wrappers that write a message to an ILogger at information or warning level.
 */
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.DataPortal.TimeReportSplitting
{
    public static class LogHelper
    {
        /// <summary>
        /// logData is passed as the message template, so any braces in it are parsed as
        /// placeholders.
        /// </summary>
        public static void LogInfo(string logData, ILogger logger)
        {
            logger.LogInformation(logData);
        }

        public static void LogWarning(string logData, ILogger logger)
        {
            logger.LogWarning(logData);
        }
    }
}
