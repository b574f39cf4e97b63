/*
 * Turns a project XML model into a PostProjectRequestItem and posts it through the repository. The
 * returned result carries only the request, for debugging.
 */
using BlInfoApiWrapper.Dto;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Export.Project.Create
{
    public class ProjectCreateExport : IBLExportProvider
	{
		private readonly IBLRepository _blRepository;
		private readonly ISalesmanService _salesmanService;

		public ProjectCreateExport(IBLRepository blRepository, ISalesmanService salesmanService)
		{
			_blRepository = blRepository;
			_salesmanService = salesmanService;
		}

		public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
		{
			var project = new PostProjectRequestItem();
			// Every lookup is null-conditional, so a missing root or element leaves that field
			// null instead of throwing.
			var timeEnd = model.Data.Root?.Element("time_end")?.Value;
			project.Name = model.Data.Root?.Element("str_workingsite")?.Value;
			project.Status = model.Data.Root?.Element("int_status")?.Value;
			project.StartDate = model.Data.Root?.Element("time_start")?.Value;
			// A blank or whitespace-only end time is sent as null.
			project.StopDate = string.IsNullOrWhiteSpace(timeEnd) ? null : timeEnd;
			project.CustomerId = model.Data.Root?.Element("str_no")?.Value;
			project.Comment = model.Data.Root?.Element("str_notes")?.Value;
			project.ContactPerson = model.Data.Root?.Element("str_buyername")?.Value;
			project.Id = model.Data.Root?.Element("str_project")?.Value;
			project.Category = "ff";
			project.Closed = false;


			// Only a numeric manager id is resolved to a name. For example, "12" calls
			// GetNameById(12), while "abc" or a missing element leaves ResponsiblePerson unset.
			if (int.TryParse(model.Data.Root?.Element("int_manager")?.Value, out var id))
				project.ResponsiblePerson = _salesmanService.GetNameById(id);

			// The API response is discarded.
			_blRepository.PostProject(project);
			
			return new ProjectCreateExportResult(project);
		}
	}
}
