/*
 * Exports selected projects as new orders. The project service runs the configured queries and
 * shapes each matching project into a NewBriterixOrderDto. Each DTO is posted through
 * IBriterixApi. Every attempt, whether it succeeds or fails, is written back as a sync post on the
 * project.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.Briterix.BriterixApi;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;
using System;
using System.Linq;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project
{
    public class ExportProject : BaseExternalSync
    {
        private readonly IBriterixApi _briterixApi;
        private readonly IProjectService _projectService;
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger _logger;
        private readonly ExportProjectConfig _config;

        public ExportProject(IBriterixApi briterixApi, IProjectService projectService, ISystemOptions systemOptions, ILogger<ExportProject> logger, ExportProjectConfig config)
        {
            _briterixApi = briterixApi;
            _projectService = projectService;
            _systemOptions = systemOptions;
            _logger = logger;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var model = new ProjectQueryModel(_config);
            // ToList materializes the export once, so the emptiness check and the loop see the
            // same set.
            var projects = _projectService.ExportAs<NewBriterixOrderDto>(new ProjectExportModel(model)).ToList();

            if (!projects.Any())
                return NoChanges();

            foreach (var project in projects)
                Export(project);

            // Reached whenever at least one project was found, even if every export failed.
            return CompletedWithChanges();
        }

        /// <summary>
        /// Failures are caught per project, so one bad project does not stop the rest. A failed
        /// attempt is recorded by passing the exception into ProjectSyncPost, which fills its
        /// Error.
        /// </summary>
        private void Export(IExportAsModelResult<NewBriterixOrderDto> project)
        {
            try
            {
                _logger.LogDebug("Exporting " + project?.ExportResult?.Project + " to briterix");
                _briterixApi.NewOrder(project.ExportResult);
                // Records success only after NewOrder returned without throwing.
                _projectService.AddSyncPost(new ProjectSyncPost(project, _systemOptions.SystemSalesmanId));
            }
            catch (Exception e)
            {
                _logger.LogError(e, e.Message);
                _projectService.AddSyncPost(new ProjectSyncPost(project, _systemOptions.SystemSalesmanId, e));
            }
        }
    }
}
