/*
 * Lists the kinds of event a log entry can record, used by AddLogCommand and LogModel.
 */
namespace Quarato.Shared.Enums
{
    public enum LogType
    {
        /// <summary>
        /// Members take implicit integers from 0 (Open) up to 16 (SystemShutDown), so inserting or
        /// reordering members renumbers every later one.
        /// </summary>
        Open,
        Login,
        Return,
        Take,
        Close,
        IllegalOpening,
        AlotestStart,
        AlcotestFail,
        AlcotestPass,
        ConfigurationChanged,
        KeyCheckedIn,
        KeyCheckedOut,
        ComputerSessionLogging,
        ServiceDisconnected,
        AlcoholTest,
        SystemRestart,
        SystemShutDown
    }
}
