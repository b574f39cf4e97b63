/*
 * Imports actions fetched from the inspection platform as workorders and writes the outcome back
 * into each action's description. Run fetches actions since the configured FetchFrom date and
 * passes each to ImportActions. ImportActions builds the mapping model and checks that the parsed
 * project number exists for the configured company. It then imports and, through
 * SendImportResponse, appends either the new workorder id or the configured no-project text. Run
 * reports changes only when at least one import succeeded.
 */
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi;

namespace ZalsaLio.ExternalSync.IAuditor.Imports
{
    public class ImportOrderSync : BaseExternalSync
    {
        private readonly IWorkorderImportService _workorderImportService;
        private readonly IImportOrderSyncConfig _config; 
        private readonly IAuditorApi _auditorApi;
        private readonly IWorkorderService _workorderService;
        private readonly ILogger<ImportOrderSync> _logger;
        private readonly IProjectService _projectService;

        public ImportOrderSync(IWorkorderImportService workorderImportService, IImportOrderSyncConfig config, 
            IAuditorApi auditorApi, IWorkorderService workorderService, ILogger<ImportOrderSync> logger, IProjectService projectService)
        {
            _workorderImportService = workorderImportService;
            _config = config;
            _auditorApi = auditorApi;
            _workorderService = workorderService;
            _logger = logger;
            _projectService = projectService;
        }

        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("IAuditor Import actions started");
            var fromDate = _config.FetchFrom;
            // Materialised into a list so the count, the emptiness check and the loop all use the
            // same results.
            var fetchedActions = _auditorApi.GetActionList(fromDate).ToList();

            _logger.LogInformation($"IAuditor Import Updates Number of fetched actions:{fetchedActions.Count()}");
            
            if (!fetchedActions.Any())
            {
                return NoChanges();
            }
            
            var hasFetchedNewTasks = false;
            // Every action is processed even after one succeeds; a failed or skipped action only
            // leaves the flag unchanged.
            foreach (var action in fetchedActions)
            {
                if (ImportActions(action)) hasFetchedNewTasks = true;
            }

            return !hasFetchedNewTasks ? NoChanges() : CompletedWithChanges();
        }

        private bool ImportActions(ActionDto action)
        {
            var auditorDynamicMappingModel = new AuditorWorkOrderDynamicMappingModel(action, _config);

            if (!ValidateProjectNumber(auditorDynamicMappingModel))
            {
                string melroroNoFound = $"Ordernummer: {_config.NoDefaultProjectText}";

                // The marker already in the description means this action was reported before, so
                // nothing is sent again and the text does not grow on each run.
                if (action.Task.Description?.Contains(melroroNoFound) ?? false)
                {
                    return false;
                }

                // Example: description "Leak" with NoDefaultProjectText "none" gives "Leak
                // Ordernummer: none"; an empty description gives just "Ordernummer: none".
                var description = string.IsNullOrEmpty(action.Task.Description)
                    ? melroroNoFound
                    : $"{action.Task.Description} {melroroNoFound}";

                SendImportResponse(action, description);
                return false;
            }

            var importResult = _workorderImportService.Import(auditorDynamicMappingModel);
            if (!importResult.Success)
            {
                _logger.LogWarning("{TaskId} is not saved to db", action.Task.TaskId);
                return false;
            }

            // With workorder id 42, this yields "Leak Ordernummer: 42".
            var newDescription = string.IsNullOrEmpty(action.Task.Description)
                ? $"Ordernummer: {importResult.Result.Id}" 
                : $"{action.Task.Description} Ordernummer: {importResult.Result.Id}";
            
            SendImportResponse(action, newDescription);
            
            return true;
        }

        private bool ValidateProjectNumber(AuditorWorkOrderDynamicMappingModel auditorDynamicMappingModel)
        {
            // Both an unparsable site name and an unknown project send the action down the
            // no-project branch.
            if (string.IsNullOrEmpty(auditorDynamicMappingModel.ProjectNo))
            {
                return false;
            }

            return _projectService.CheckIfProjectExists(auditorDynamicMappingModel.ProjectNo, _config.Company);
        }

        private void SendImportResponse(ActionDto action, string description)
        {
            var actionImportPutObject = new ActionImportPutObjectModel()
            {
                Description = description
            };
            
            _logger.LogInformation("Exporting {TaskId} description: {Description}", action.Task.TaskId, actionImportPutObject.Description);
            // The task id is passed in the hyphenated form it was received in.
            _auditorApi.ExportMelroroId(action.Task.TaskId, actionImportPutObject); 
        }
    }
}
