/*
 * Describes one export attempt for a project, to be stored by the project service. The attempt
 * counts as successful when no exception was passed in, and as failed with concatenated messages
 * otherwise.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using System;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project
{
    public class ProjectSyncPost : IAddSyncPostModel
    {
        private readonly IExportAsModelResult<NewBriterixOrderDto> _project;
        private readonly Exception _exception;

        public string UpdateId => null;
        public int? NoRetry => 1;
        /// <summary>
        /// Evaluated on every read, so Executed and Completed can differ slightly and change
        /// between reads.
        /// </summary>
        public DateTime? Executed => DateTime.Now;
        public int? Attempts => 1;
        /// <summary>
        /// Serializes the DTO that was sent, so the stored post shows the exact payload.
        /// </summary>
        public string DebugData => JsonConvert.SerializeObject(_project.ExportResult);
        public int ProjectId => _project.ProjectId;
        public DateTime? Completed => DateTime.Now;
        public string Error => GetError();
        public int? SalesmanId { get; }

        public ProjectSyncPost(IExportAsModelResult<NewBriterixOrderDto> project, int? salesmanId, Exception exception = null)
        {
            _project = project;
            _exception = exception;
            SalesmanId = salesmanId;
        }

        private string GetError()
        {
            if (_exception == null)
                return null;

            return _exception.ConcatenateMessages();
        }
    }
}
