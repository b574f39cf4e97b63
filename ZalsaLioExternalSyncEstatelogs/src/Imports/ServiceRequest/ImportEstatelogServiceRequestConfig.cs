/*
 * Adapts a generic sync config and one fetched Estatelogs service request for the workorder
 * import. The config class reads connection settings from the numbered generic parameters. It
 * falls back to "Estatelogs" as the external system name when the fourth parameter is null or
 * empty. The mapping model pairs a service request with that config and keys the workorder by the
 * request's Uuid under the external-reference specification. It also lists default field values
 * taken from the request, and AllowUpdate is always false, so existing workorders are not changed
 * through this model.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi;
using ZalsaLio.Core.Services.WorkorderImport;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest;
using ZalsaLio.Core.Types.Import;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Estatelogs.Imports.ServiceRequest
{
    using ServiceRequest = ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest.ServiceRequest;

    public class ImportEstatelogServiceRequestConfig : BaseExternalSyncConfig, IImportEstatelogServiceRequestConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportEstatelogServiceRequestConfig(ExternalSyncConfig syncConfig)
            :base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string BaseUrl => _syncConfig.Parameter1;
        public string Token => _syncConfig.Parameter2;
        public string DefaultProject => _syncConfig.Parameter3;
        /// <summary>
        /// An empty string counts as unset, the same as null.
        /// </summary>
        public string ExternalSystem => string.IsNullOrEmpty(_syncConfig.Parameter4) ? "Estatelogs" : _syncConfig.Parameter4;
    }

    public class WorkorderDynamicMappingModel : IWorkorderDynamicMappingModel<ServiceRequest>
    {
        private readonly IImportEstatelogServiceRequestConfig _config;

        public ServiceRequest Model { get; }

        public string Specification => "workorder_externalreference";
        public string ExternalSystem => _config.ExternalSystem;
        /// <summary>
        /// Together with ExternalSystem, this identifies the imported workorder; Model must be
        /// non-null when it is read.
        /// </summary>
        public string ExternalReference => Model.Uuid;

        /// <summary>
        /// A new array is built on each read. Submitter and information fields use null-conditional
        /// access and yield null when absent.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<ServiceRequest>> DefaultMappings => new[]
        {
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_contactperson", x => x.Information?.Submitter?.Name),
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_contactemail", x => x.Information?.Submitter?.Email),
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_contactphone", x => x.Information?.Submitter?.Telephone),
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_str_project", x => x.Property.Uuid),            
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_description", x => x.Information?.Description),
            new DymanicMappingDefaultValue<ServiceRequest>("workorder_time_start", x => x.Created.Datetime),
        };

        public int CompanyId => _config.CompanyId;
        public string DefaultProject => _config.DefaultProject;
        /// <summary>
        /// Constant false for every request mapped by this model.
        /// </summary>
        public bool AllowUpdate => false;

        public WorkorderDynamicMappingModel(ServiceRequest model, IImportEstatelogServiceRequestConfig config)
        {
            _config = config;
            Model = model;
        }
    }
}
