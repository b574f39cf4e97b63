/*
 * Declares the work-order import command and the outcomes an import can report.
 */
using System.Threading.Tasks;


namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder
{
    public interface IWorkorderCommands
    {
        Task<ImportWorkorderResponse> ImportAsync(ImportWorkorderCommand command);

    }

    public enum ImportResult
    {
        /// <summary>
        /// Zero makes Undefined the enum's default value.
        /// </summary>
        Undefined = 0,
        Unmodified = 1,
        Modified = 2,
        Created = 3,
        Rejected = 4
    }
}
