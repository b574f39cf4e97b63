/*
 * Writes salary data fetched by the sync into the SQL Server database. Each call opens and
 * disposes its own context, so every employee or paycode is saved by its own SaveChanges. One
 * method links an employee number to an external id on the salesman table. The other upserts a
 * paycode into imported_salarycode, keyed by company and GUID.
 */
using System;
using System.Linq;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Sync.Repository
{
    public class SalaryDataRepository : ISalaryDataRepository
    {
        private readonly ISystemOptions _systemOptions;

        public SalaryDataRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void SetSalesmanVismaOnlineId(int companyId, string employeeNumber, string vismaOnlineId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The != filter means a salesman whose id already matches is not found, so neither
                // the id nor time_modified changes, and with no match nothing is saved. When
                // several salesmen of the company share an employee number, only the first match
                // is updated.
                var salesman = context.salesman
                    .Where(s => s.int_company == companyId)
                    .Where(s => s.str_employeenumber == employeeNumber)
                    .Where(s => s.str_vismaonline_id != vismaOnlineId)
                    .FirstOrDefault();

                if (salesman != null)
                {
                    salesman.str_vismaonline_id = vismaOnlineId;
                    // The timestamp is local server time from DateTime.Now.
                    salesman.time_modified = DateTime.Now;

                    context.SaveChanges();
                }
            }
        }

        public void SaveSalaryCode(int companyId, PaycodeModel paycode)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Guid.Parse throws if Id is not a GUID string, before any query runs. The
                // exception then ends the caller's paycode loop.
                var id = Guid.Parse(paycode.Id);
                var salaryCode = context.imported_salarycode
                    .Where(sc => sc.int_company == companyId)
                    .Where(sc => sc.guid_id == id)
                    .FirstOrDefault();

                // A new paycode id inserts a row. A known one has its code and description
                // overwritten, so the fetched values win on every run.
                if (salaryCode == null)
                {
                    salaryCode = new imported_salarycode
                    {
                        int_company = companyId,
                        guid_id = id,
                        str_code = paycode.PaycodeNumber,
                        str_description = paycode.PaycodeName
                    };

                    context.imported_salarycode.Add(salaryCode);
                }
                else
                {
                    salaryCode.str_code = paycode.PaycodeNumber;
                    salaryCode.str_description = paycode.PaycodeName;
                }

                context.SaveChanges();
            }
        }
    }
}
