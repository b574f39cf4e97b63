/*
 * Runs the salary data sync: it pulls employees and paycodes changed since FetchFrom from the
 * salary API and hands each one to the repository for the configured company. Employees are
 * handled before paycodes. An exception from either step propagates out of Run, so a failure while
 * syncing employees leaves paycodes unsynced.
 */
using Melroro.Tools.RestApi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.Sync.Repository;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Sync
{
    public class SalaryDataSync : BaseExternalSync
    {
        private readonly ISalaryDataRepository _repository;
        private readonly IVismaVlsApiClient _api;
        private readonly SalaryDataSyncConfig _config;

        public SalaryDataSync(ISalaryDataRepository repository, IVismaVlsApiClient api, SalaryDataSyncConfig config)
        {
            _repository = repository;
            _api = api;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            SyncEmployees();
            SyncSalaryCodes();

            // The result reports changes whether or not anything was written.
            return CompletedWithChanges();
        }

        private void SyncEmployees()
        {
            var employees = _api.GetEmployees(_config.FetchFrom);

            foreach (var employee in employees)
            {
                // Employees without a number are skipped because the repository finds salesmen by
                // employee number.
                if (!string.IsNullOrEmpty(employee.EmployeeNumber))
                {
                    _repository.SetSalesmanVismaOnlineId(_config.CompanyId, employee.EmployeeNumber, employee.Id);
                }
            }
        }

        private void SyncSalaryCodes()
        {
            var salaryCodes = _api.GetPaycodes(_config.FetchFrom);

            foreach (var paycode in salaryCodes)
            {
                _repository.SaveSalaryCode(_config.CompanyId, paycode);
            }
        }
    }
}
