/*
 * Declares a client that fetches an error report for a case id.
 */
using ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models;
using System.Threading.Tasks;


namespace ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess
{
    public interface ISyrerioDbAccessApiClient
    {
        Task<ErrorReport> GetErrorReport(string caseId);
    }
}
