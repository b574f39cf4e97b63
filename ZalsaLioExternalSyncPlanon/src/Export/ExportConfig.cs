/*
 * Maps the numbered parameters of an external sync configuration to export settings, on top of the
 * Planon authentication settings from the base class. The group mapping and the default group are
 * parsed once, in the constructor. The other properties read the configuration on each access, so
 * a missing or invalid value throws only when that property is used. The fetch start time falls
 * back from the last sync to the creation time and is clamped to a fixed lower bound.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Planon.Export
{
    public class ExportConfig : PlanonAuthenticationConfiguration
    {
        public const string DEFAULT_PLANON_GROUP = "SG";

        private readonly ExternalSyncConfig _config;

        public ExportConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            Custom8GroupMapping = ParseCustom8GroupMapping(config.Parameter8);
            DefaultPlanonGroup = string.IsNullOrWhiteSpace(config.Parameter11)
                ? DEFAULT_PLANON_GROUP
                : config.Parameter11.Trim();
        }

        /// <summary>
        /// Throws when the configuration has no company.
        /// </summary>
        public virtual int CompanyId => _config.Company ?? throw new ArgumentNullException("_config.Company");

        public virtual DateTime FetchFrom => GetFetchFrom();

        /// <summary>
        /// Parses again on every access and returns a new instance, so DynamicQuery parse errors
        /// surface here.
        /// </summary>
        public DynamicQuery Query => DynamicQuery.Parse(_config.Parameter7);

        /// <summary>
        /// The Uri constructor throws if Parameter9 is null or not an absolute address.
        /// </summary>
        public Uri MelroroBaseUrl => new Uri(_config.Parameter9);

        public string ValbeTraKey => _config.Parameter10;

        public string SystemName => !String.IsNullOrWhiteSpace(_config.Parameter13) ? _config.Parameter13 : "Planon";

        /// <summary>
        /// Required: a blank Parameter14 throws when this is read, not when the configuration is
        /// built.
        /// </summary>
        public string Planon_ServiceProvider_Supplier =>
            string.IsNullOrWhiteSpace(_config.Parameter14)
            ? throw new ArgumentException("Planon ServiceProvider_Supplier (Parameter14) is invalid.")
            : _config.Parameter14.Trim();

        public string Planon_External_Requestor =>
            string.IsNullOrWhiteSpace(_config.Parameter15)
            ? throw new ArgumentException("Planon External_Requestor (Parameter15) is invalid.")
            : _config.Parameter15.Trim();

        public Dictionary<int, string> Custom8GroupMapping { get; set; }

        public string DefaultPlanonGroup { get; set; }

        private DateTime GetFetchFrom()
        {
            // The last sync time is used unless a resync is requested or the sync time is missing
            // or MinValue. In that case the creation time is used, and MinValue if that is missing
            // too.
            var fetchFrom = !_config.Resync && _config.Sync.HasValue && _config.Sync.Value != DateTime.MinValue
                ? _config.Sync.Value
                : _config.Created.GetValueOrDefault(DateTime.MinValue);

            var fetchFromMin = new DateTime(1970, 1, 1);
            // Clamps to the fixed lower bound, so a MinValue fallback becomes that bound instead
            // of year one.
            return fetchFrom >= fetchFromMin ? fetchFrom : fetchFromMin;
        }


        private static Dictionary<int, string> ParseCustom8GroupMapping(string input)
        {
            var mapping = new Dictionary<int, string>();

            if (string.IsNullOrWhiteSpace(input))
                return mapping;

            // Each line reads "number=group", so "12=GroupA" maps 12 to "GroupA". Trimming also
            // removes a trailing "\r". Lines that do not match, such as "a=b=c" or a non-numeric
            // key, are skipped silently.
            foreach (var line in input.Split('\n'))
            {
                var trimmed = line.Trim();
                if (string.IsNullOrWhiteSpace(trimmed))
                    continue;

                var parts = trimmed.Split('=');
                if (parts.Length == 2 &&
                    int.TryParse(parts[0].Trim(), out var custom8Value) &&
                    !string.IsNullOrWhiteSpace(parts[1].Trim()))
                {
                    // Dictionary.Add throws ArgumentException if the same number appears on two
                    // lines.
                    mapping.Add(custom8Value, parts[1].Trim());
                }
            }

            return mapping;
        }
    }
}
