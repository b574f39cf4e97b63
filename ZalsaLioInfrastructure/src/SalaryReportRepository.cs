/*
 * Reads a salary report as a SalaryReportModel and changes its status. Each method uses a
 * short-lived context per call. When no row has the given id, both methods throw NotFoundException
 * rather than skipping the row.
 */
using ZalsaLio.Core.Infrastructure.SalaryReport;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.Exceptions;
using ZalsaLio.EntityFramework;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure
{
    public class SalaryReportRepository : ISalaryReportRepository
    {
        private readonly ISystemOptions _options;

        public SalaryReportRepository(ISystemOptions options)
        {
            _options = options;
        }

        public SalaryReportModel GetById(int id)
        {
            using (var entities = Entities.ConnectToSqlServer(_options.DatabaseConnectionString))
            {
                // The projection runs in SQL, and int_status is cast to the nullable enum. A
                // stored null stays null, and any stored number becomes an enum value even if no
                // member is defined for it.
                return entities.salaryreport
                    .Where(s => s.id == id)
                    .Select(s => new SalaryReportModel
                    {
                        Id = s.id,
                        SalesmanId = s.int_salesman,
                        Period = s.time_period,
                        Status = (SalaryReportStatus?)s.int_status,
                        Created = s.time_created,
                        Modified = s.time_modified
                    }).FirstOrDefault() ?? throw new NotFoundException($"SalaryReport ID={id} was not found", null);
            }
        }

        public void SetStatus(int id, SalaryReportStatus status)
        {
            using (var entities = Entities.ConnectToSqlServer(_options.DatabaseConnectionString))
            {
                var salaryReport = entities.salaryreport.Where(s => s.id == id).FirstOrDefault();
                if (salaryReport is null)
                    throw new NotFoundException($"SalaryReport ID={id} was not found", null);

                // No explicit state change is needed, because change tracking picks up these
                // assignments on the entity this context loaded. time_modified takes local server
                // time.
                salaryReport.int_status = (int)status;
                salaryReport.time_modified = DateTime.Now;
                entities.SaveChanges();
            }
        }
    }
}
