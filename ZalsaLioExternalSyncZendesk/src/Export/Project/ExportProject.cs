/*
 * Exports projects from the project service to Zendesk as organizations. Run builds a
 * ProjectQueryModel from the sync config, then asks the project service to export matching
 * projects as ExportProjectDto rows through ProjectExportModel, which names the external system
 * and supplies default field mappings. Each row is wrapped in a ZendeskOrganisationDto, whose
 * Organization property computes the Zendesk payload from the row on every read. The payload is
 * handed to an IZendeskApi. The factory picks that API from the configured base URL. Failures are
 * collected per project and reported once the whole list has been processed.
 */
using System;
using System.Linq;
using System.Text;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Project;
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.ExternalSync.Zendesk.Constants;

namespace ZalsaLio.ExternalSync.Zendesk.Export.Project
{
    public class ExportProject : BaseExternalSync
    {
        private readonly IProjectService _projectService;
        private readonly ExportProjectSyncConfig _config;
        private readonly ZendeskApi.IZendeskApi _zendeskApi;
        private readonly ILogger<ExportProject> _logger;

        public ExportProject(IProjectService projectService, ExportProjectSyncConfig config, ZendeskApi.IZendeskApi zendeskApi, ILogger<ExportProject> logger)
        {
            _projectService = projectService;
            _config = config;
            _zendeskApi = zendeskApi;
            _logger = logger;
        }

        /// <summary>
        /// Returns NoChanges when the query yields nothing. Otherwise it returns Completed, flagged
        /// with whether any API call reported success, and attaches the collected error text when
        /// at least one project failed.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            _logger.LogInformation("Zendesk: Export started");
            var queryModel = new ProjectQueryModel(_config);
            // ToList runs the export once, so the Any check and the loop read the same
            // materialized rows instead of enumerating the export twice.
            var queryProjects = _projectService.ExportAs<ExportProjectDto>(new ProjectExportModel(queryModel)).ToList();
            if (!queryProjects.Any())
            {
                return NoChanges();
            }

            var errorBuilder = new StringBuilder();
            var hasApiCalls = false;
            foreach (var projectResult in queryProjects)
            {
                // The try sits inside the loop, so one failing project is logged and recorded
                // while the remaining projects are still exported.
                try
                {
                    _logger.LogInformation($"Zendesk: Exporting project {projectResult.ProjectId}");
                    // The compound assignment always evaluates the call, so every project is
                    // posted even after the flag is already true. The flag becomes true as soon as
                    // one call returns true.
                    hasApiCalls |= _zendeskApi.PostCreateUpdate(new ZendeskOrganisationDto(projectResult.ExportResult));
                }
                catch (Exception exception)
                {
                    _logger.LogError(exception, $"Zendesk: Error while exporting project {projectResult.ProjectId}");
                    errorBuilder.AppendLine($"Zendesk: Error while exporting project {projectResult.ProjectId}");
                    // Each failure adds two entries to the error text: the project line and the
                    // exception rendered by ToMelroroJsonSafe(true).
                    errorBuilder.AppendLine(exception.ToMelroroJsonSafe(true));
                }
            }
            
            if(errorBuilder.Length > 0)
            {
                // hasApiCalls is still passed on the error path, so projects that succeeded before
                // or after a failure are not lost from the result.
                return Completed(hasApiCalls, x => x.ReportError(errorBuilder.ToString()));
            }
            return Completed(hasApiCalls);
        }

    }

    /// <summary>
    /// Row type requested from ExportAs. Because it implements IZendeskOrganisationModelResult,
    /// each exported row can be wrapped directly in a ZendeskOrganisationDto.
    /// </summary>
    public class ExportProjectDto : IZendeskOrganisationModelResult
    {
        public string MelroroSystem { get; set; }
        public string EconomySystem { get; set; }
        public string CustomerInformation { get; set; }
        public string CustomerMelroroManager { get; set; }
        public string MelroroEnvironment { get; set; }
        public string MelroroEnvironmentId { get; set; }
        public string Domains { get; set; }
        public string AccountManager { get; set; }
        public string Name { get; set; }
        public string ExternalId { get; set; }
        public string SalesManager { get; set; }
    }

    /// <summary>
    /// Builds ExportProject instances for sync configs of type ExportZendeskProject, sharing the
    /// injected project service, token repository and logger factory across created syncs.
    /// </summary>
    public class ExportProjectFactory : IExternalSyncFactory
    {
        private readonly IProjectService _projectService;
        private readonly ILoggerFactory _loggerFactory;
        private readonly ITokenRepository _tokenRepository;

        public ExportProjectFactory(IProjectService projectService, ITokenRepository tokenRepository, ILoggerFactory loggerFactory)
        {
            _projectService = projectService;
            _tokenRepository = tokenRepository;
            _loggerFactory = loggerFactory;
        }
        
        public bool AppliesTo(Core.Types.__ExternalSync.ExternalSyncConfig externalSyncConfig)
            => externalSyncConfig.ResourceType == (int)Core.Types.Enums.ExternalSyncType.ExportZendeskProject;
        public IExternalSync Create(Core.Types.__ExternalSync.ExternalSyncConfig syncConfig)
        {
            var exportProjectSyncConfig = new ExportProjectSyncConfig(syncConfig);
            // A null or empty base URL selects WriteToFileApi. No token manager is created and no
            // HTTP request is made in that case.
            if (string.IsNullOrEmpty(exportProjectSyncConfig.BaseUrl))
            {
                return new ExportProject(_projectService,
                                        exportProjectSyncConfig,
                                        new ZendeskApi.WriteToFileApi(),
                                        _loggerFactory.CreateLogger<ExportProject>());
            }

            // The token manager receives the whole config, for the client credentials and base
            // URL, plus the company id that keys the stored token.
            var authTokenManager = new ZendeskApi.AuthTokenManager(exportProjectSyncConfig, exportProjectSyncConfig.CompanyId, _tokenRepository, _loggerFactory.CreateLogger<ZendeskApi.AuthTokenManager>());
            return new ExportProject(_projectService,
                                    exportProjectSyncConfig,
                                    new ZendeskApi.ZendeskApi(exportProjectSyncConfig.BaseUrl, authTokenManager),
                                    _loggerFactory.CreateLogger<ExportProject>());
        }
    }

    /// <summary>
    /// Flattens the generic sync config into named settings: Parameter1 is the base URL, Parameter2
    /// the client id, Parameter3 the client secret and Parameter7 the extra query text.
    /// </summary>
    public class ExportProjectSyncConfig
    {
        public readonly int CompanyId;
        public readonly string BaseUrl;
        /// <summary>
        /// Neither constructor assigns this field, so it keeps DateTime.MinValue and the
        /// project_modified lower bound is the earliest possible date.
        /// </summary>
        public readonly DateTime FetchFrom = DateTime.MinValue;
        public readonly System.Collections.Generic.List<DynamicQuery> Queries;
        public readonly string ClientId;
        public readonly string ClientSecret;

        public ExportProjectSyncConfig(Core.Types.__ExternalSync.ExternalSyncConfig syncConfig)
        {
            // A config without a company gets -1 as its company id, which then feeds both the
            // project_company filter and the token lookup.
            CompanyId = syncConfig.Company ?? -1;
            BaseUrl = syncConfig.Parameter1;
            Queries = DynamicQuery.ReadQueriesFromString(syncConfig.Parameter7).ToList();
            ClientId = syncConfig.Parameter2;
            ClientSecret = syncConfig.Parameter3;
        }

        /// <summary>
        /// Builds the same settings from explicit values instead of an ExternalSyncConfig. The
        /// query string is parsed exactly as Parameter7 is.
        /// </summary>
        public ExportProjectSyncConfig(int companyId, string baseUrl, string queries, string clientId, string clientSecret)
        {
            CompanyId = companyId;
            BaseUrl = baseUrl;
            Queries = DynamicQuery.ReadQueriesFromString(queries).ToList();
            ClientId = clientId;
            ClientSecret = clientSecret;
        }
    }

    /// <summary>
    /// Export request for the project service. The default mappings fill Name from Workingsite,
    /// AccountManager from ManagerName and ExternalId from the project Id. A new array is built on
    /// each read of DefaultMappings.
    /// </summary>
    public class ProjectExportModel : IProjectExportModel
    {
        public IProjectQueryModel Query { get; }
        public string ExternalSystem => Configuration.SYNC_SYSTEM_NAME;
        public System.Collections.Generic.IEnumerable<Core.Types.DynamicMapping.IDynamicExportDefaultMapping<IProjectModelResult>> DefaultMappings => new[]
        {
            new Core.SharedKernel.Mapping.ExportMapping.DynamicExportDefaultMapping<IProjectModelResult>("Name", project => project.Workingsite),
            new Core.SharedKernel.Mapping.ExportMapping.DynamicExportDefaultMapping<IProjectModelResult>("AccountManager", project => project.ManagerName),
            new Core.SharedKernel.Mapping.ExportMapping.DynamicExportDefaultMapping<IProjectModelResult>("ExternalId", project => project.Id),
        };

        public ProjectExportModel(IProjectQueryModel query)
        {
            Query = query;
        }
    }

    internal class ProjectQueryModel : IProjectQueryModel
    {
        private System.Collections.Generic.IEnumerable<IDynamicQuery> _dynamicQueries;
        private readonly ExportProjectSyncConfig _config;

        /// <summary>
        /// The filters are built on first access and cached in _dynamicQueries, so later reads
        /// return the same list.
        /// </summary>
        public System.Collections.Generic.IEnumerable<IDynamicQuery> DynamicQueries => _dynamicQueries ?? (_dynamicQueries = ParseDynamicQueries());

        public ProjectQueryModel(ExportProjectSyncConfig config)
        {
            _config = config;
        }

        /// <summary>
        /// The company equality filter comes first, then the modified-since filter, then every
        /// query parsed from the config, in its original order.
        /// </summary>
        private System.Collections.Generic.IEnumerable<IDynamicQuery> ParseDynamicQueries()
        {
            var queries = new System.Collections.Generic.List<IDynamicQuery>
            {
                new DynamicQuery("project_company", _config.CompanyId, DynamicQueryOperator.Equal),
                new DynamicQuery("project_modified", _config.FetchFrom, DynamicQueryOperator.GTEq)
            };
            queries.AddRange(_config.Queries);
            return queries;
        }
    }

    public interface IZendeskOrganisationModelResult
    {
        string ExternalId { get; }
        string MelroroSystem { get; }
        string EconomySystem { get; }
        string CustomerInformation { get; }
        string CustomerMelroroManager { get; }
        string MelroroEnvironment { get; }
        string MelroroEnvironmentId { get; }
        string Domains { get; }
        string AccountManager { get; }
        string Name { get; }
        string SalesManager { get; }
    }

    public interface IZendeskOrganisationDto
    {
        IZendeskProperties Organization { get; }
    }

    /// <summary>
    /// Serializes as {"organization": {...}}, the single wrapper object sent in the
    /// create-or-update request body.
    /// </summary>
    public class ZendeskOrganisationDto : IZendeskOrganisationDto
    {
        private readonly IZendeskOrganisationModelResult _model;

        public ZendeskOrganisationDto(IZendeskOrganisationModelResult model)
        {
            _model = model;
        }

        [JsonProperty("organization")]
        public IZendeskProperties Organization => new ZendeskProperties(_model);
    }

    public interface IZendeskProperties
    {
        string External_id { get; }
        string Name { get; }
        System.Collections.Generic.List<string> Domain_names { get; }
        System.Collections.Generic.Dictionary<string, string> Organization_fields { get; }
    }

    /// <summary>
    /// Computed view of one row that maps its values onto Zendesk organization JSON field names
    /// through JsonProperty attributes. Every property is evaluated on read and nothing is stored
    /// except the row itself.
    /// </summary>
    public class ZendeskProperties : IZendeskProperties
    {
        private readonly IZendeskOrganisationModelResult _project;

        [JsonProperty("external_id")]
        public string External_id => "MELRORO-" + _project.ExternalId;

        [JsonProperty("name")]
        public string Name => _project.Name;

        [JsonProperty("domain_names")]
        public System.Collections.Generic.List<string> Domain_names => _project.Domains?.Split(' ').Where(x => !string.IsNullOrWhiteSpace(x)).ToList() ?? new System.Collections.Generic.List<string>();

        [JsonProperty("organization_fields")]
        public System.Collections.Generic.Dictionary<string, string> Organization_fields => new System.Collections.Generic.Dictionary<string, string>()
        {
            { "rk_kundinformation", _project.CustomerInformation },
            { "melroro__konsult", _project.AccountManager },
            { "melroro_ansvarig_hos_kund", _project.CustomerMelroroManager },
            { "melroro_milj", _project.MelroroEnvironment },
            { "melroro_milj_id", _project.MelroroEnvironmentId },
            { "melroro__systemlicens", _project.MelroroSystem?.Replace("-Melroro", string.Empty) },
            { "rk_ekonomisystem", _project.EconomySystem },
            { "saljansvarig", _project.SalesManager },
        };
        public ZendeskProperties(IZendeskOrganisationModelResult model)
        {
            _project = model;
        }
    }
}
