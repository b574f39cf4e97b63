/*
 * Export result that holds the posted project request. DebugData serializes the request to JSON on
 * each read. ReadBackId, GuidId and UpdateId are never assigned, so they stay null.
 */
using BlInfoApiWrapper.Dto;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Project.Create
{
    public class ProjectCreateExportResult : IExternalSyncExportResult
    {
		private readonly PostProjectRequestItem _project;

		public string DebugData => JsonConvert.SerializeObject(_project);
		public int? ReadBackId { get; }
		public Guid? GuidId { get; }
		public string UpdateId { get; }

		public ProjectCreateExportResult(PostProjectRequestItem project)
		{
			_project = project;
		}
	}
}
