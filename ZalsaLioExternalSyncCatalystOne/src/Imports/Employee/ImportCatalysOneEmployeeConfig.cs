/*
 * Maps the generic numbered parameters of an ExternalSyncConfig to named settings for the
 * CatalystOne employee import. Comma lists, line-based filters and "id:name" text are parsed again
 * on every property read, with no caching.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class ImportCatalysOneEmployeeConfig : BaseExternalSyncConfig, IImportCatalysOneEmployeeConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportCatalysOneEmployeeConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string BaseUrl => _syncConfig.Parameter1;
        public string ImportClientId => _syncConfig.Parameter2;
        public string ImportClientSecret => _syncConfig.Parameter3;

        public override DateTime FetchFrom => GetFetchFrom();

        /// <summary>
        /// Splits on commas and trims, so "A, B" gives "A" and "B"; a null parameter gives an empty
        /// sequence, and empty entries such as in "A,,B" are kept.
        /// </summary>
        public IEnumerable<string> AccessGroupsProperty => _syncConfig.Parameter4?.Split(',').Select(x => x.Trim()) ?? Enumerable.Empty<string>();

        public string ExportClientId => _syncConfig.Parameter5;
        public string ExportClientSecret => _syncConfig.Parameter6;

        public IEnumerable<CustomFieldFilter> CustomFieldFilters => ParseCustomFieldFilters(_syncConfig.Parameter7);

        public int? MelroroFieldId => GetMelroroFieldId(_syncConfig.Parameter9);

        public string MelroroFieldName => GetMelroroFieldName(_syncConfig.Parameter9);

        public string EmployeeNumberField => _syncConfig.Parameter10;

        public IEnumerable<string> DefaultAccessGroups => _syncConfig.Parameter11?.Split(',').Select(x => x.Trim()) ?? Enumerable.Empty<string>();

        private IEnumerable<CustomFieldFilter> ParseCustomFieldFilters(string input)
        {
            if (string.IsNullOrEmpty(input))
                return Enumerable.Empty<CustomFieldFilter>();

            // Each line has the form "Field=v1,v2", so "Dept=Sales, Support" gives field "Dept"
            // with values "Sales" and "Support". Lines with no '=' or more than one '=' are
            // dropped, empty values are removed before trimming, and filters left with no values
            // are discarded.
            return Regex.Split(input, "\r\n|\r|\n")
                .ToList()
                .Where(line => line.Count(c => c == '=') == 1)
                .Select(line => line.Split('='))
                .Select(keyValues => new CustomFieldFilter
                {
                    Field = keyValues[0].Trim(),
                    Values = keyValues[1].Split(',').Where(v => !string.IsNullOrEmpty(v)).Select(v => v.Trim()).ToArray()
                })
                .Where(x => x.Values.Length > 0);
        }

        private DateTime GetFetchFrom()
        {
            // A resync, or a missing or minimum previous sync time, yields DateTime.MinValue so
            // the fetch is not limited by modification date.
            if (Resync || (_syncConfig.Sync == null || _syncConfig.Sync == DateTime.MinValue))
                return DateTime.MinValue;

            return _syncConfig.Sync.Value;
        }

        private int? GetMelroroFieldId(string input)
        {
            if (string.IsNullOrEmpty(input))
                return null;

            // Parameter9 has the form "id:name", so "42:SalesmanId" gives 42. Input without
            // exactly one colon, or with a non-numeric id part, gives null.
            if (input.Count(c => c == ':') != 1)
                return null;

            var split = input.Split(':');

            if (int.TryParse(split[0], out var id))
                return id;

            return null;
        }

        private string GetMelroroFieldName(string input)
        {
            if (string.IsNullOrEmpty(input))
                return null;

            if (input.Count(c => c == ':') != 1)
                return null;

            var split = input.Split(':');

            // For "42:SalesmanId" this gives "SalesmanId"; the name is returned even when the id
            // part is not numeric.
            return split[1];
        }
    }
}
