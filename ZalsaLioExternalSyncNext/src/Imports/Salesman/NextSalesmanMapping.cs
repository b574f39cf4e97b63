/*
 * Adapts one salesman from Next into the salesman import's dynamic mapping by supplying default
 * field values and an external reference. It also reads two access-group lists out of sync config
 * text. The company default reads CompanyId only when its lambda is invoked, so CompanyId must be
 * set before the defaults are evaluated. SalesmanSyncConfig splits two free-text parameters into
 * group names line by line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Next.ApiClient.Models;

namespace ZalsaLio.ExternalSync.Next.Imports.Salesman
{
    internal class NextSalesmanMapping : ISalesmanDynamicMappingModel<NextSalesman>, ISalesmanExternalReferenceLookup
    {
        public NextSalesmanMapping(NextSalesman salesman)
        {
            Model = salesman;
        }

        public NextSalesman Model { get; }

        public string ExternalSystem => "Next";

        public IEnumerable<IDymanicMappingDefaultValue<NextSalesman>> DefaultMappings
        {
            get
            {
                // Active maps to status 0 and inactive to 2; the email also fills the username,
                // and the group is fixed at 1.
                return new[]
               {
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_status", x => x.Active ? 0 : 2),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_email", x => x.Email),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_employeenumber", x => x.EmployeeNo),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_username", x => x.Email),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_name", x => x.Name),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_group", x => 1),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_company", x => CompanyId),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_external_id", x => x.Id.ToString()),
                    new DymanicMappingDefaultValue<NextSalesman>("salesman_external_system", x => ExternalSystem),

                };
            }
        }

        /// <summary>
        /// Read lazily by the salesman_company default; if never set it stays 0.
        /// </summary>
        public int CompanyId { get; set; }

        public bool AllowUpdate => true;

        /// <summary>
        /// Same text as the salesman_external_id default, so lookups by reference find records
        /// created by this mapping.
        /// </summary>
        public string ExternalReference => Model.Id.ToString();
    }

    public class SalesmanSyncConfig : NextSyncConfig
    {
        public SalesmanSyncConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        /// Parameter7 is split on Environment.NewLine used as a regex pattern, blank or
        /// whitespace-only lines are dropped, and null gives an empty list. For example, "A", a
        /// blank line and "B" give A and B. The split runs again on every read.
        /// </summary>
        public IEnumerable<string> DefaultAccessGroups => _syncConfig.Parameter7 == null ?
            Enumerable.Empty<string>() :
            Regex.Split(_syncConfig.Parameter7, Environment.NewLine).Where(x => !string.IsNullOrWhiteSpace(x));

        /// <summary>
        /// Same rules as DefaultAccessGroups, applied to Parameter8.
        /// </summary>
        public IEnumerable<string> AdminAccessGroups => _syncConfig.Parameter8 == null ?
            Enumerable.Empty<string>() :
            Regex.Split(_syncConfig.Parameter8, Environment.NewLine).Where(x => !string.IsNullOrWhiteSpace(x));

        private readonly ExternalSyncConfig _syncConfig;
    }
}
