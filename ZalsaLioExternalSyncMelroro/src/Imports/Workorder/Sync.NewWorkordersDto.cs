/*
 * Passes the import config's fetch start, queries, system name and creation time to the
 * repository's new-workorder fetch.
 */
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public class NewWorkordersDto : INewWorkordersDto
    {
        private readonly IImportMelroroWorkorderConfig _config;
        /// <summary>
        /// Every property reads the config on access, so Queries is parsed again on each read.
        /// </summary>
        public DateTime FetchFrom => _config.FetchFrom;
        public IEnumerable<DynamicQuery> Queries => _config.Queries;
        public string ExternalSystem => _config.ExternalMelroroSystemName;        
        public DateTime SyncCreated => _config.SyncCreated;
        public NewWorkordersDto(IImportMelroroWorkorderConfig config)
        {
            _config = config;            
        }
    }
}
