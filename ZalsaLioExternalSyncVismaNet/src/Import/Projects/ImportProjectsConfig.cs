/*
 * Settings for the project import, layered on the connection settings: company id, resync flag, a
 * fetch start bounded by a fixed cutoff, and the project number segment id. That id is read from
 * Parameter10 with int.Parse, so it throws on a missing or non-numeric value.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Projects
{
    using System;

    using ZalsaLio.Core.Types.__ExternalSync;

    public class ImportProjectsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;

        private readonly DateTime _hardCodedStartDateForImport;

        public ImportProjectsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;

            _hardCodedStartDateForImport = new DateTime(2020, 1, 1); // We don't need anything older than 2020
        }

        public int CompanyId => _config.Company();

        public bool Resync => _config.IsResync();

        public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

        public int ProjectNumberSegmentId => _config.ProjectNumberSegmentId();
    }
}
