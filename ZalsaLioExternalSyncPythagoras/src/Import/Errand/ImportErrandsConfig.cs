/*
 * Reads the errand import's settings from the numbered parameters of the generic sync config. The
 * restrictions and the write-back value type id are parsed again on each property access.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Pythagoras.Import.Errand
{
    public class ImportErrandsConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportErrandsConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        ///     The Pythagoras API url.
        /// </summary>
        public string BaseUrl
        {
            get { return _syncConfig.Parameter1; }
        }


        /// <summary>
        ///     Pythagoras API key.
        /// </summary>
        public string ApiKey
        {
            get { return _syncConfig.Parameter2; }
        }
        

        /// <summary>
        ///     This is the default project name for any import,
        ///     in case mapping does not find or specify another default project.
        /// </summary>
        public string DefaultProject
        {
            get { return _syncConfig.Parameter3; }
        }

        /// <summary>
        ///     Url to Melroro api.
        /// </summary>
        public string ValbeTraUrl
        {
            get { return _syncConfig.Parameter4; }
        }

        /// <summary>
        ///     Melroro api key.
        /// </summary>
        public string ValbeTraKey
        {
            get { return _syncConfig.Parameter5; }
        }

        public string MelroroFilePath
        {
            // An empty or null Parameter6 falls back to the folder name "filer".
            get { return string.IsNullOrEmpty(_syncConfig.Parameter6) ? "filer" : _syncConfig.Parameter6; }
        }

        public IDictionary<string, IEnumerable<string>> MustHaveRestrictions
        {
            get { return GetRestrictions(_syncConfig.Parameter7); }
        }

        public IDictionary<string, IEnumerable<string>> IgnoreRestrictions
        {
            get { return GetRestrictions(_syncConfig.Parameter8); }
        }

        public int ExternalAONumberValueTypeId
        {
            // Zero when Parameter9 is missing or not an integer; ImportErrands writes the
            // workorder id back only when this is above zero.
            get { return int.TryParse(_syncConfig.Parameter9, out var x) ? x : 0; }
        }
        
        /// <summary>
        /// Each line of the form key=value;value becomes one entry, with the key and values
        /// trimmed. Lines without exactly one '=' are dropped, and a repeated key makes
        /// ToDictionary throw. Example: "12 = A; B" and "34=C" on separate lines give 12 → [A, B]
        /// and 34 → [C].
        /// </summary>
        private IDictionary<string, IEnumerable<string>> GetRestrictions(string restrictions)
        {
            if (string.IsNullOrEmpty(restrictions))
            {
                return new Dictionary<string, IEnumerable<string>>();
            }

            // Lines are split on Environment.NewLine, so text with a different line ending stays
            // one line and is then dropped for having more than one '='.
            return Regex.Split(restrictions, Environment.NewLine)
                .Select(line => line.Split('='))
                .Where(keyValue => keyValue.Length == 2)
                .ToDictionary(
                    keyValue => keyValue[0].Trim(),
                    keyValue => keyValue[1].Split(';').Select(x => x.Trim()));
        }
    }
}
