/*
 * Lists projects from the repository and wraps each row as a ProjectModelResult. It also exports
 * projects into a caller-chosen type T. For that, a DynamicExportMappingProvider is combined from
 * three sources: the caller's default mappings, the stored value mappings for the Project property
 * name, and a fixed table from column names to project accessors. Project existence checks and
 * sync-post recording go straight to the same repository. ExportAsModelResult pairs each export
 * with its project id, and AddSyncPostDto forwards a sync-post model to the repository.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Types.ModelValueMapping;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;

namespace ZalsaLio.Services.Project
{
    public class ProjectService : IProjectService
    {
        /// <summary>
        /// Source of project rows, existence checks and sync-post writes.
        /// </summary>
        private readonly IProjectRepository _projectRepository;
        /// <summary>
        /// Supplies the stored value mappings that ExportAs hands to the export mapping provider.
        /// </summary>
        private readonly IModelValueMappingRepository _modelValueMappingRepository;

        public ProjectService(
            IProjectRepository projectRepository,
            IModelValueMappingRepository modelValueMappingRepository)
        {
            _projectRepository = projectRepository;
            _modelValueMappingRepository = modelValueMappingRepository;
        }

        /// <summary>
        /// The repository query runs when List is called, but the wrapping Select is deferred. Each
        /// ProjectModelResult is therefore created as the caller enumerates, and again on every
        /// re-enumeration.
        /// </summary>
        public IEnumerable<IProjectModelResult> List(IProjectQueryModel model)
        {
            return _projectRepository
                .List(new ProjectQueryDto(model))
                .Select(x => new ProjectModelResult(x));
        }

        /// <summary>
        /// Materialised with ToList. This lets the emptiness check and the later export pass share
        /// one repository query instead of running it twice.
        /// </summary>
        public IEnumerable<IExportAsModelResult<T>> ExportAs<T>(IProjectExportModel model)
        {
            var projects = _projectRepository.List(new ProjectQueryDto(model.Query))
                .Select(x => new ProjectModelResult(x))
                .ToList();

            // Returning early skips loading value mappings and building the provider when the
            // query matched nothing.
            if (!projects.Any())
                return Enumerable.Empty<IExportAsModelResult<T>>();

            // Fetched once for the whole batch and keyed by the Project property-name constant
            // type. ToList gives the provider a fixed list instead of a deferred query.
            var mappingValues = _modelValueMappingRepository
                .GetValueMappings(new[] { typeof(Core.SharedKernel.Constants.PropertyName.Project) })
                .ToList();

            // A new accessor table is built on each export call.
            var propertyNameMappings = GetPropertyNameMappings();

            // One provider is created per export and reused for every project. It receives the
            // default mappings, the stored value mappings, the accessor table and the external
            // system from the model.
            var mappingProvider = new DynamicExportMappingProvider<IProjectModelResult>(
                model.DefaultMappings,
                mappingValues,
                propertyNameMappings,
                model.ExternalSystem);

            // ToList forces every project's export to be computed before returning, so the caller
            // gets finished results rather than a lazy sequence that still uses the provider.
            return projects.Select(project =>
                new ExportAsModelResult<T>(
                    project,
                    mappingProvider.ExportAs<T>(project)))
                .ToList();
        }
        /// <summary>
        /// Despite its name, this returns only the repository's existence check for the reference
        /// and company. No project is loaded, and the result matches CheckIfProjectExists.
        /// </summary>
        public bool GetProject(string reference, int company)
        {
            return _projectRepository.CheckIfProjectExists(reference, company);
        }

        /// <summary>
        /// Maps each export column name to a function that reads that field from a project, boxing
        /// the value as object. For example, "project_str_project" reads ProjectNumber and
        /// "project_no" reads No. The collection initializer uses Add, so a repeated key would
        /// throw ArgumentException whenever this method runs.
        /// </summary>
        private IDictionary<string, Func<IProjectModelResult, object>> GetPropertyNameMappings()
        {
            return new Dictionary<string, Func<IProjectModelResult, object>>
            {
                { "project_custom1", x => x.Custom1 },
                { "project_custom2", x => x.Custom2 },
                { "project_custom3", x => x.Custom3 },
                { "project_custom4", x => x.Custom4 },
                { "project_custom5", x => x.Custom5 },
                { "project_custom6", x => x.Custom6 },
                { "project_custom7", x => x.Custom7 },
                { "project_custom8", x => x.Custom8 },
                { "project_custom9", x => x.Custom9 },
                { "project_custom10", x => x.Custom10 },
                { "project_custom11", x => x.Custom11 },
                { "project_custom12", x => x.Custom12 },
                { "project_custom13", x => x.Custom13 },
                { "project_custom14", x => x.Custom14 },
                { "project_custom15", x => x.Custom15 },
                { "project_custom16", x => x.Custom16 },
                { "project_custom17", x => x.Custom17 },
                { "project_custom18", x => x.Custom18 },
                { "project_custom19", x => x.Custom19 },
                { "project_custom20", x => x.Custom20 },
                { "project_custom21", x => x.Custom21 },
                { "project_custom22", x => x.Custom22 },
                { "project_custom23", x => x.Custom23 },
                { "project_custom24", x => x.Custom24 },
                { "project_custom25", x => x.Custom25 },
                { "project_custom26", x => x.Custom26 },
                { "project_custom27", x => x.Custom27 },
                { "project_custom28", x => x.Custom28 },
                { "project_custom29", x => x.Custom29 },
                { "project_custom30", x => x.Custom30 },
                { "project_customtext1", x => x.CustomText1 },
                { "project_customtext2", x => x.CustomText2 },
                { "project_customtext3", x => x.CustomText3 },
                { "project_customtext4", x => x.CustomText4 },
                { "project_customtext5", x => x.CustomText5 },
                { "project_customtext6", x => x.CustomText6 },
                { "project_customtext7", x => x.CustomText7 },
                { "project_customtext8", x => x.CustomText8 },
                { "project_customtext9", x => x.CustomText9 },
                { "project_customtext10", x => x.CustomText10 },
                { "project_customtext11", x => x.CustomText11 },
                { "project_customtext12", x => x.CustomText12 },
                { "project_customtext13", x => x.CustomText13 },
                { "project_customtext14", x => x.CustomText14 },
                { "project_customtext15", x => x.CustomText15 },
                { "project_customtext16", x => x.CustomText16 },
                { "project_customtext17", x => x.CustomText17 },
                { "project_customtext18", x => x.CustomText18 },
                { "project_customtext19", x => x.CustomText19 },
                { "project_customtext20", x => x.CustomText20 },
                { "project_customtext21", x => x.CustomText21 },
                { "project_customtext22", x => x.CustomText22 },
                { "project_customtext23", x => x.CustomText23 },
                { "project_customtext24", x => x.CustomText24 },
                { "project_customtext25", x => x.CustomText25 },
                { "project_customtext26", x => x.CustomText26 },
                { "project_customtext27", x => x.CustomText27 },
                { "project_customtext28", x => x.CustomText28 },
                { "project_customtext29", x => x.CustomText29 },
                { "project_customtext30", x => x.CustomText30 },
                { "project_str_project", x => x.ProjectNumber },
                { "project_status", x => x.Status },
                { "project_debitmethod", x => x.DebitMethod },
                { "project_project0", x => x.Project0 },
                { "project_project1", x => x.Project1 },
                { "project_project2", x => x.Project2 },
                { "project_start", x => x.Start },
                { "project_end", x => x.End },
                { "project_workingsite", x => x.Workingsite },
                { "project_assigner", x => x.Assigner },
                { "project_office", x => x.Office },
                { "project_company", x => x.Company },
                { "project_modified", x => x.Modified },
                { "project_lastinvoice", x => x.LastInvoice },
                { "project_manager", x => x.Manager },
                { "project_city", x => x.City },
                { "project_pricelist", x => x.PriceList },
                { "project_invoice_address1", x => x.InvoiceAddress1 },
                { "project_invoice_address2", x => x.InvoiceAddress2 },
                { "project_invoice_postcode", x => x.InvoicePostCode },
                { "project_invoice_city", x => x.InvoiceCity },
                { "project_status1", x => x.Status1 },
                { "project_status2", x => x.Status2 },
                { "project_status4", x => x.Status4 },
                { "project_status5", x => x.Status5 },
                { "project_status6", x => x.Status6 },
                { "project_buyername", x => x.BuyerName },
                { "project_buyerphone", x => x.BuyerPhone },
                { "project_notes", x => x.Notes },
                { "project_buyeremail", x => x.BuyerEmail },
                { "project_invoicemarking", x => x.InvoiceMarking },
                { "project_reopenedbysupplierinvoice", x => x.ReOpenedBysupplierInvoice },
                { "project_invoice_email", x => x.InvoiceEmail },
                { "project_corporateno", x => x.Corporateno },
                { "project_latitude", x => x.Latitude },
                { "project_longitude", x => x.Longitude },
                { "project_comment", x => x.Comment },
                { "project_price", x => x.Price },
                { "project_no", x => x.No },
            };
        }
        /// <summary>
        /// Delegates straight to the repository.
        /// </summary>
        public bool CheckIfProjectExists(string strprojectNo, int company)
        {
            return _projectRepository.CheckIfProjectExists(strprojectNo, company);
        }
        /// <summary>
        /// The model is wrapped rather than copied, so the repository reads the model's current
        /// field values through the DTO.
        /// </summary>
        public void AddSyncPost(IAddSyncPostModel model)
        {
            _projectRepository.AddSyncPost(new AddSyncPostDto(model));
        }
    }

    /// <summary>
    /// Pairs one project's export output with that project's id, so callers can match results back
    /// to projects.
    /// </summary>
    public class ExportAsModelResult<T> : IExportAsModelResult<T>
    {
        private readonly IProjectModelResult _project;

        /// <summary>
        /// The value produced by the mapping provider for this project.
        /// </summary>
        public T ExportResult { get; }

        /// <summary>
        /// Read from the held project on each access rather than stored separately.
        /// </summary>
        public int ProjectId => _project.Id;

        public ExportAsModelResult(IProjectModelResult project, T export)
        {
            _project = project;
            ExportResult = export;
        }
    }

    /// <summary>
    /// Forwards every sync-post field from the wrapped model on each read. ProjectId is the only
    /// non-nullable member, so it always carries a value.
    /// </summary>
    public class AddSyncPostDto : IAddSyncPostDto
    {
        private readonly IAddSyncPostModel _model;

        public string UpdateId => _model.UpdateId;
        public int? SalesmanId => _model.SalesmanId;
        public int? NoRetry => _model.NoRetry;
        public DateTime? Executed => _model.Executed;
        public int? Attempts => _model.Attempts;
        public string DebugData => _model.DebugData;
        public int ProjectId => _model.ProjectId;
        public DateTime? Completed => _model.Completed;
        public string Error => _model.Error;

        public AddSyncPostDto(IAddSyncPostModel model)
        {
            _model = model;
        }
    }
}
