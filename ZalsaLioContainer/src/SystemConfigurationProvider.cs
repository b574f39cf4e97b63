/*
 * Turns the database meta-settings into Options keys, so SystemOptions can bind them alongside
 * file-based settings. Load fetches all settings once and picks each by its exact Property name,
 * taking the first match when several share a name; the hash and salesman come from separate
 * service calls.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Configuration;
using ZalsaLio.Core.Services.SystemConfiguration;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;

namespace ZalsaLio.Container
{
    public class SystemConfigurationProvider : ConfigurationProvider
    {
        private readonly ISystemConfigurationService _systemConfigurationService;

        public SystemConfigurationProvider(ISystemConfigurationService systemConfigurationServiceFactory)
        {
            _systemConfigurationService = systemConfigurationServiceFactory;
        }

        public override void Load()
        {
            // ToList runs one query, and every lookup below scans that same list.
            IEnumerable<IMetaSettingModelResult> result = _systemConfigurationService.GetAllMetaSettings().ToList();

            Data.Add("Options:SystemId", result.FirstOrDefault(x => x.Property == "systemid")?.Value ?? string.Empty);
            Data.Add("Options:SystemName", result.FirstOrDefault(x => x.Property == "system_name")?.Value ?? string.Empty);
            // Derived from system_name: a name of "Shop" gives "Shop", a space and the fixed
            // no-reply address in angle brackets; a missing row leaves only the space and the
            // address.
            Data.Add("Options:SystemMail", (result.FirstOrDefault(x => x.Property == "system_name")?.Value ?? string.Empty) + " <no-reply@mail.example>");
            Data.Add("Options:SystemBaseUrl", result.FirstOrDefault(x => x.Property == "system_base_full_url")?.Value ?? string.Empty);
            // Only the three API URLs fall back to fixed URLs; the other string keys fall back to
            // empty strings.
            Data.Add("Options:ApiCentral", result.FirstOrDefault(x => x.Property == "api_central")?.Value ?? "https://central.example/");
            Data.Add("Options:ApiAdmin", result.FirstOrDefault(x => x.Property == "api_admin")?.Value ?? "https://admin2.example/");
            Data.Add("Options:ApiMetrics", result.FirstOrDefault(x => x.Property == "api_metrics")?.Value ?? "https://metrics.example/");
            Data.Add("Options:SystemHash", _systemConfigurationService.GetSystemHash());
            // A null salesman stores a null value, so the bound option keeps its default.
            Data.Add("Options:SystemSalesmanId", _systemConfigurationService.GetSystemSalesman()?.ToString());
            // A missing row stores null, so binding leaves the length at 0 ("" would not bind to an int).
            Data.Add("Options:ProjectSegmentsOptions:ProjectFormat0Length", result.FirstOrDefault(x => x.Property == "project_format_0_length")?.Value);
            Data.Add("Options:ProjectSegmentsOptions:ProjectFormat1Length", result.FirstOrDefault(x => x.Property == "project_format_1_length")?.Value);
            IMetaSettingModelResult withoutDash = result.FirstOrDefault(x => x.Property == "project_format_without_dash");
            // Stored as "True" or "False"; a value that doesn't parse gives false, and a missing
            // row gives null, which leaves the flag false.
            Data.Add("Options:ProjectSegmentsOptions:ProjectFormatWithoutDash", withoutDash == null ? null : StringToBoolean.ToBoolean(withoutDash.Value, false).ToString());
        }
    }
}
