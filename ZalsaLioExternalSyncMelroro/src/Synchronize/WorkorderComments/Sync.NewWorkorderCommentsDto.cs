/*
 * Filter passed to the repository when fetching new external comments: the fetch start and the
 * queries parsed from config slot 7, parsed again on each read.
 */
using ZalsaLio.Core.Services.Workorder;
using System;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class NewWorkorderCommentsDto : INewWorkorderCommentsDto
    {
        private readonly ISynchronizeMelroroWorkorderCommentsConfig _config;
        public DateTime FetchFrom => _config.FetchFrom;
        public IEnumerable<DynamicQuery> Queries => _config.Queries;

        public NewWorkorderCommentsDto(ISynchronizeMelroroWorkorderCommentsConfig config) 
        {
            _config = config;
        }
    }
}
