/*
 * Runs one employee import. It fetches users from CatalystOne and keeps those that have an
 * employee number and match every configured custom-field filter. Each kept user is imported as a
 * salesman and has its access groups synchronized, and the salesman id is written into a
 * configured custom field. Only users whose field was added or changed are sent back through
 * UpdateEmployees. ImportEmpoyees is a lazy iterator, so the import and access work run when its
 * result is enumerated.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi;
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class ImportCatalystOneEmployee : BaseExternalSync
    {
        private readonly ICatalystOneApiRepostory _catalystOneApiRepostory;
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly IImportCatalysOneEmployeeConfig _config;


        public ImportCatalystOneEmployee(ICatalystOneApiRepostory catalystOneApiRepostory, ISalesmanImportService salesmanImportService, IAccessService accessService, IImportCatalysOneEmployeeConfig config)
        {
            _catalystOneApiRepostory = catalystOneApiRepostory;
            _salesmanImportService = salesmanImportService;
            _accessService = accessService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var employees = _catalystOneApiRepostory.GetEmployees(new EmployeeDto(_config));

            // employeeId must have a value
            employees = employees.Where(x => x.CUSTOM_FIELDS.FIELD.Any(field => field.NAME == _config.EmployeeNumberField && !string.IsNullOrEmpty(field.VALUE.value)));

            // apply filtering
            if (_config.CustomFieldFilters.Any())
            {
                // Each filter narrows the previous sequence, so filters combine with AND. Within a
                // filter a user matches when a field of that name, case-insensitive, equals any
                // listed value. Filters Dept=Sales and Country=NO,SE keep only Sales users in NO
                // or SE.
                employees = _config.CustomFieldFilters.Aggregate(employees, (current, filter) 
                    => current.Where(x => x.CUSTOM_FIELDS.FIELD.Any(field => field.NAME.Equals(filter.Field, StringComparison.OrdinalIgnoreCase) 
                    && filter.Values.Any(v => v.Equals(field.VALUE.value, StringComparison.OrdinalIgnoreCase)))));
            }

            // Materializes the query so the fetched sequence and its filters are evaluated once.
            var empoyeeFiltered = employees.ToList();

            if (!empoyeeFiltered.Any())
                return NoChanges();

            // Default mappings pair target keys with selectors on the user; the company comes from
            // config, and missing standard fields map to null.
            DymanicMappingDefaultValue<User>[] dymanicMappingDefaultValues = new DymanicMappingDefaultValue<User>[]
            {
                new DymanicMappingDefaultValue<User>("salesman_company", x => _config.CompanyId),
                new DymanicMappingDefaultValue<User>("salesman_name", x => x.STANDARD_FIELDS.NAME?.value),
                new DymanicMappingDefaultValue<User>("salesman_email", x => x.STANDARD_FIELDS.EMAIL?.value),
                new DymanicMappingDefaultValue<User>("salesman_username", x => x.STANDARD_FIELDS.USERNAME?.value),
                new DymanicMappingDefaultValue<User>("salesman_supervisor", x => x.STANDARD_FIELDS.SUPERVISOR?.EMPLOYEE_ID),
                new DymanicMappingDefaultValue<User>("salesman_id", x => x.STANDARD_FIELDS.UNIQUE_IMPORT_ID?.value),
                new DymanicMappingDefaultValue<User>("salesman_office", x => x.STANDARD_FIELDS.JOB_LOCATION?.value)
            };

            // ToList drives the iterator, which performs the import and access synchronization for
            // every employee.
            var updatedEmployees = ImportEmpoyees(empoyeeFiltered, dymanicMappingDefaultValues).ToList();

            if (updatedEmployees.Any())
                _catalystOneApiRepostory.UpdateEmployees(updatedEmployees);
            // Reports changes even when no employee needed writing back.
            return CompletedWithChanges();
        }

        protected IEnumerable<User> ImportEmpoyees(IEnumerable<User> employees, DymanicMappingDefaultValue<User>[] defaultMappings)
        {
            foreach (var employee in employees)
            {
                // A null result skips the user entirely: no access sync and no write-back.
                var salesman = _salesmanImportService.Import(new SalesmanDynamicMappingModel(_config, employee, defaultMappings));
                if (salesman == null)
                    continue;

                SynchronizeAccessGroups(employee, salesman.Id);

                // False covers both an unchanged value and no configured field id, and in both
                // cases the employee is not sent back.
                if (!employee.TryCreateOrUpdateMelroroField(_config, salesman.Id.ToString()))
                    continue;
                yield return employee;
            }
        }

        /// <summary>
        /// Gathers the values of each configured multi-value custom field plus the default groups.
        /// A field that is absent contributes nothing, and duplicates are not removed here.
        /// </summary>
        private void SynchronizeAccessGroups(CatalystOneApi.User employee, int salesmanId)
        {
            var accessGroups = new List<string>();
            foreach (var accessGroupProperty in _config.AccessGroupsProperty)
            {
                accessGroups.AddRange(employee.CUSTOM_FIELDS.FIELD.FirstOrDefault(x => x.NAME == accessGroupProperty)?.VALUES.VALUE.Select(x => x.value) ?? Enumerable.Empty<string>());
            }
            accessGroups.AddRange(_config.DefaultAccessGroups);

            _accessService.SynchronizeAccessGroups(new SynchronizeAccessGroupsModel(salesmanId, accessGroups));
        }
    }

    /// <summary>
    /// One parsed filter line: a field name and the values accepted for it.
    /// </summary>
    public class CustomFieldFilter
    {
        public string Field { get; set; }
        public string[] Values { get; set; }
    }
}
