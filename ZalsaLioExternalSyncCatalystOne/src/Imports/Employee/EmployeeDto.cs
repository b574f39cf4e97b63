/*
 * Passes the employee query to the API repository, exposing only the config's FetchFrom as the
 * last-modified lower bound.
 */
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;
using System;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class EmployeeDto : IEmployeeDto
    {
        private readonly IImportCatalysOneEmployeeConfig _config;

        public EmployeeDto(IImportCatalysOneEmployeeConfig config)
        {
            _config = config;
        }

        public DateTime? FetchFromLastModified => _config.FetchFrom;
    }
}
