/*
 * Builds a PutProjectRequestItem from the project XML model and sends it as an update. It maps the
 * same elements as ProjectCreateExport.
 */
using BlInfoApiWrapper.Dto;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.Salesman;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Project.Update
{
    public class ProjectUpdateExport : IBLExportProvider
	{
		private readonly IBLRepository _blRepository;
		private readonly ISalesmanService _salesmanService;

		public ProjectUpdateExport(IBLRepository blRepository, ISalesmanService salesmanService)
		{
			_blRepository = blRepository;
			_salesmanService = salesmanService;
		}

		public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
		{
			// Unlike the create path, a missing root throws immediately instead of producing an
			// all-null request.
			var xElement = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

			// Category is sent empty here, while the create path sends "ff". A blank end time
			// becomes null, as on create.
			var project = new PutProjectRequestItem()
			{
				Name = xElement.Element("str_workingsite")?.Value,
				Status = xElement.Element("int_status")?.Value,
				StartDate = xElement.Element("time_start")?.Value,
				StopDate = string.IsNullOrWhiteSpace(xElement.Element("time_end")?.Value) ? null : xElement.Element("time_end")?.Value,
				CustomerId = xElement.Element("str_no")?.Value,
				Comment = xElement.Element("str_notes")?.Value,
				ContactPerson = xElement.Element("str_buyername")?.Value,
				Id = xElement.Element("str_project")?.Value,
				Closed = false,
				Category = "",
			};

			// A non-numeric or missing manager id leaves ResponsiblePerson unset.
			if (int.TryParse(xElement.Element("int_manager")?.Value, out var id)) 
				project.ResponsiblePerson = _salesmanService.GetNameById(id);

			// The update response is discarded; only the request is returned in the result.
			_blRepository.UpdateProject(project);

			return new ProjectUpdateExportResult(project);
		}
	}
}
