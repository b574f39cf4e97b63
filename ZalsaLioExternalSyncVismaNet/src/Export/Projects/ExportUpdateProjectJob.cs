/*
 * Builds subaccount dimension requests for projects and sends them with PUT to
 * v1/dimension/subaccount under the configured project segment. Creates and updates share the
 * endpoint and the request shape: one segment value keyed by str_project and described by
 * str_workingsite. The only differences are the operation, Insert or Update, and how the active
 * flag is set. AppliesTo uses IsUpdate to route project models to UpdateProjectExport or
 * CreateProjectExport. Both return the Location received from the PUT, wrapped in CreatedProject
 * for debug output.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using Microsoft.Extensions.Logging;
using System;
using System.Net.Http;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.VismaNet.Export.Projects
{
    using SegmentValue = ZalsaLio.ExternalSync.VismaNet.ApiClient.Export.SegmentValue;
    public static class ExternalSyncExtension
    {
        /// <summary>
        /// The config is needed only to decide the active flag through IsProjectActive.
        /// </summary>
        public static DimensionRequest UpdateProjectRequest(this IExternalSyncModelResult model, ExportConfig config)
        {
            if (model.Data.Root == null)
            {
                throw new Exception("No data in IExternalSyncModelResult.");
            }

            return new DimensionRequest
            {
                segmentValues = new SegmentValue[]
                {
                    new SegmentValue
                    {
                        // value is passed as plain text, while description and active are wrapped
                        // in Value.
                        operation = "Update",
                        value = model.Data.Root.Element("str_project")?.Value,
                        description = new Value<string>(model.Data.Root.Element("str_workingsite")?.Value),
                        active = new Value<bool>(IsProjectActive(model.Data.Root, config))
                    }
                }
            };
        }

        /// <summary>
        /// Status 1, 2 and 6 are active, and 4 is active unless ProjectInactiveWhenBilling is set.
        /// Any other number, a missing element or non-numeric text gives inactive; for example,
        /// status 4 with the flag on gives false.
        /// </summary>
        private static bool IsProjectActive(this XElement element, ExportConfig config)
        {
            if (int.TryParse(element.Element("int_status")?.Value, out int intStatus))
            {
                return intStatus switch
                {
                    1 => true,
                    2 => true,
                    4 => !config.ProjectInactiveWhenBilling,
                    6 => true,
                    _ => false
                };
            }

            return false;
        }

        /// <summary>
        /// New projects are always sent as active, whatever their status element holds.
        /// </summary>
        public static DimensionRequest CreateProjectRequest(this IExternalSyncModelResult model)
        {
            if (model.Data.Root == null)
            {
                throw new Exception("No data in IExternalSyncModelResult.");
            }

            return new DimensionRequest
            {
                segmentValues = new SegmentValue[]
                {
                    new SegmentValue
                    {
                        operation = "Insert",
                        value = model.Data.Root.Element("str_project")?.Value,
                        description = new Value<string>(model.Data.Root.Element("str_workingsite")?.Value),
                        active = new Value<bool>(true)
                    }
                }
            };
        }
    }

    public class UpdateProjectExport : BaseExport
    {
        protected override int ExternalSyncType { get; } = 376;
        public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.Project && model.IsUpdate();

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
        {
            var exportConfig = new ExportConfig(externalSyncConfig);

            // The segment id check runs before any API client is created, so a missing id fails
            // without any request being sent.
            if (!exportConfig.ProjectNumberSegmentId.HasValue)
            {
                throw new ArgumentException("Missing project segment id (ProjectNumberSegmentId).");
            }

            var apiClient = new VismaNetApiClient(exportConfig);

            var endpoint = new Endpoint(exportConfig.Url, "v1/dimension/subaccount")
            {
                SegmentId = exportConfig.ProjectNumberSegmentId
            };

            var json = externalSync.UpdateProjectRequest(exportConfig);

            // The returned Location is passed on as the project number for debug output. The
            // .Result call blocks and wraps failures in an AggregateException.
            var location = apiClient.PutAndGetLocation(endpoint, json).Result;

            return new CreatedProject(json, location);
        }
    }

    public class CreatedProject : IExternalSyncExportResult
    {
        private readonly DimensionRequest _sent;
        private readonly string _projectNumber;

        public CreatedProject(DimensionRequest sent, string projectNumber)
        {
            _sent = sent;
            _projectNumber = projectNumber;
        }

        public string DebugData => "SENT:" + Environment.NewLine +
                                   JsonConvert.SerializeObject(_sent, Formatting.Indented) + Environment.NewLine +
                                   Environment.NewLine + "RECEIVED:" + Environment.NewLine +
                                   "Project number: " + _projectNumber;

        /// <summary>
        /// These three ids are never assigned in the class, so they stay null. Only DebugData
        /// carries the sent request and the location.
        /// </summary>
        public int? ReadBackId { get; }

        public Guid? GuidId { get; }

        public string UpdateId { get; }
    }

    public class CreateProjectExport : BaseExport
    {
        protected override int ExternalSyncType { get; } = 376;
        public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.Project && !model.IsUpdate();

        public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
        {
            var exportConfig = new ExportConfig(externalSyncConfig);

            if (!exportConfig.ProjectNumberSegmentId.HasValue)
            {
                throw new ArgumentException("Missing project segment id (ProjectNumberSegmentId).");
            }

            var apiClient = new VismaNetApiClient(exportConfig);

            var endpoint = new Endpoint(exportConfig.Url, "v1/dimension/subaccount")
            {
                SegmentId = exportConfig.ProjectNumberSegmentId
            };

            // The create request needs no config, since the active flag is fixed to true.
            var json = externalSync.CreateProjectRequest();

            var location = apiClient.PutAndGetLocation(endpoint, json).Result;

            return new CreatedProject(json, location);
        }
    }
}
