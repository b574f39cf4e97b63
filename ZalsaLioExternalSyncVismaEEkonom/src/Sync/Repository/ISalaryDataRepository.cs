/*
 * Stores salary data per company: an employee's Visma Online id, looked up by employee number, and
 * pay codes.
 */
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Sync.Repository;

public interface ISalaryDataRepository
{
    void SetSalesmanVismaOnlineId(int companyId, string employeeNumber, string vismaOnlineId);
    void SaveSalaryCode(int companyId, PaycodeModel paycode);
}
