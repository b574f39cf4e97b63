/*
 * Serves workorder reads and writes by wrapping each incoming model in a repository DTO, calling
 * IWorkorderRepository, and wrapping each returned row in a model-result object. List-returning
 * methods end in ToList, so the repository query runs and is fully read during the call and not
 * later when the caller enumerates. ExportAs joins this path to a second repository: it loads
 * workorder value mappings, adds a fixed table of property accessors, and builds a
 * DynamicExportMappingProvider that turns each modified workorder into an export of type T. The
 * only state is the two repositories taken in the constructor; no call depends on an earlier one.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.Constants;
using ZalsaLio.Core.SharedKernel.Mapping.ExportMapping;
using ZalsaLio.Core.Types.Models;
using ZalsaLio.Core.Types.ModelValueMapping;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Services.Workorder
{
    /// <summary>
    /// Application service behind IWorkorderService; every method hands off to a repository, and
    /// ExportAs is the only one with logic of its own.
    /// </summary>
    public class WorkorderService : IWorkorderService
    {
        private readonly IWorkorderRepository _workorderRepository;
        /// <summary>
        /// Used only by ExportAs, to fetch the value mappings for workorder properties.
        /// </summary>
        private readonly IModelValueMappingRepository _modelValueMappingRepository;
        /// <summary>
        /// Stores both repositories without a null check, so a null one only fails when a method
        /// first uses it.
        /// </summary>
        public WorkorderService(IWorkorderRepository workorderRepository, IModelValueMappingRepository modelValueMappingRepository)
        {
            _workorderRepository = workorderRepository;
            _modelValueMappingRepository = modelValueMappingRepository;
        }

        /// <summary>
        /// Returns a list of ExternalWorkorderUpdatesModelResult, one per repository row, and an
        /// empty list when no row matches.
        /// </summary>
        public IEnumerable<IExternalWorkorderUpdatesModelResult> GetExternalWorkorderUpdates(IExternalWorkorderUpdatesModel model)
        {
            return _workorderRepository
                .GetExternalWorkorderUpdates(new ExternalWorkorderUpdatesDto(model))
                .Select(dtoResult => new ExternalWorkorderUpdatesModelResult(dtoResult))
                .ToList();
        }
        /// <summary>
        /// The repository method here is named GetExternalWorkorderCommentsUpdates, with a plural
        /// Comments, unlike this service method.
        /// </summary>
        public IEnumerable<IExternalWorkorderCommentUpdatesModelResult> GetExternalWorkorderCommentUpdates(IExternalWorkorderCommentUpdatesModel model)
        {
            return _workorderRepository
                .GetExternalWorkorderCommentsUpdates(new ExternalWorkorderCommentUpdatesDto(model))
                .Select(x => new ExternalWorkorderCommentUpdatesModelResult(x))
                .ToList();
        }

        public IExternalWorkorderCommentUpdatesModelResult GetLatestSystemComment(int id)
        {
            var result = _workorderRepository.GetLatestSystemComment(id);
            // A missing comment gives null to the caller instead of a wrapper built around null.
            return result == null ? null : new ExternalWorkorderCommentUpdatesModelResult(result);

        }
        public ILastTimeReportModelResult GetLastTimeReport(ILastTimeReportModel model)
        {
            // Unlike GetLatestSystemComment, whatever the repository returns is wrapped with no
            // null check.
            return new LastTimeReportModelResult(_workorderRepository.GetLastTimeReport(new LastTimeReportDto(model)));
        }
        
        public List<TimeReportModel> GetCertifiedTimeReports(int workorderId)
        {
            // Passes the repository's list straight through, without converting it to result
            // models.
            return _workorderRepository.GetCertifiedTimeReports(workorderId);
        }

        /// <summary>
        /// Two AddComment overloads exist; the compile-time type of the argument decides which
        /// repository overload receives the converted model.
        /// </summary>
        public void AddComment(IAddWorkorderCommentModel model)
        {
            _workorderRepository.AddComment(new AddWorkorderCommentDto(model));
        }

        public void AddComment(IAddExternalWorkorderCommentModel model)
        {
            // The external model is wrapped in AddeExternalWorkorderCommentModel, not a DTO,
            // before it reaches the repository.
            _workorderRepository.AddComment(new AddeExternalWorkorderCommentModel(model));
        }

        public IEnumerable<ITimeReportModelResult> GetExternalWorkorderNewTimeReports(IExternalWorkorderNewTimeReportsModel model)
        {
            return _workorderRepository
                .GetExternalWorkorderNewTimeReports(new ExternalWorkorderNewTimeReportsDto(model))
                .Select(x => new TimeReportModelResult(x))
                .ToList();
        }

        public IEnumerable<IExternalReferenceModelResult> GetExternalReferences(IExternalReferencesModel model)
        {
            return _workorderRepository.GetExternalReferences(new ExternalReferencesDto(model))
                .Select(x => new ExternalReferenceModelResult(x)).ToList();
        }

        /// <summary>
        /// Looks up by external id within one company; the repository result is wrapped without a
        /// null check.
        /// </summary>
        public IExternalReferenceModelResult GetIdByExternalReference(string externalId, int company)
        {
            return new ExternalReferenceModelResult(_workorderRepository.GetIdByExtReference(externalId, company));
        }

        /// <summary>
        /// Finds the modified workorders, then pairs each one with its export as T, built from the
        /// caller's default mappings, the stored value mappings and the local property table.
        /// </summary>
        public IEnumerable<IExportAsModelResult<T>> ExportAs<T>(IExportAsModel model)
        {
            var workorders = _workorderRepository
                .GetModifiedWorkorderStatus(new WorkorderQueryDto(model.Query))
                .Select(x => new ExternalWorkorderModelResult(x))
                .ToList();

            // Returning early skips loading the value mappings and building the provider when
            // there is nothing to export; callers get an empty sequence, never null.
            if (!workorders.Any())
                return Enumerable.Empty<IExportAsModelResult<T>>();

            // Only mappings stored under the PropertyName.Workorder type are loaded, so mappings
            // kept for other entities play no part in this export.
            var valueMappings = _modelValueMappingRepository
                .GetValueMappings(new[] { typeof(PropertyName.Workorder) })
                .ToList();


            // A new table is built on every call, so the provider never shares its dictionary with
            // another export.
            var propertyMappings = GetPropertyNameMappings();

            // The provider receives the external system from the model, along with both mapping
            // sets, so two calls with different systems can export the same workorder differently.
            var mappingProvider = new DynamicExportMappingProvider<IWorkorderModelResult>(
                model.DefaultMappings,
                valueMappings,
                propertyMappings,
                model.ExternalSystem
            );

            // Each result holds the source workorder beside its export, so callers can still read
            // fields such as Id after mapping.
            return workorders
                .Select(order => new ExportAsModelResult<T>(order, mappingProvider.ExportAs<T>(order)))
                .ToList();
        }

        /// <summary>
        /// Runs the same query and projection as the first step of ExportAs but returns the
        /// workorders without mapping them.
        /// </summary>
        public IEnumerable<IWorkorderModelResult> GetUpdatedWorkorderStatus<T>(IExportAsModel model)
        {
            return _workorderRepository
                .GetModifiedWorkorderStatus(new WorkorderQueryDto(model.Query))
                .Select(x => new ExternalWorkorderModelResult(x))
                .ToList();
        }

        public IEnumerable<IExternalWorkorderUpdatesModelResult> GetExternalWorkordersByStatuses(IGetExternalWorkordersByStatusesModel model)
        {
            return _workorderRepository
                .GetExternalWorkordersByStatuses(new GetExternalWorkordersByStatusesDto(model))
                .Select(dtoResult => new ExternalWorkorderUpdatesModelResult(dtoResult))
                .ToList();
        }

        public ISumArticleCategoryTimeModelResult SumArticleCategoryHours(ISumArticleCategoryTimeModel model)
        {
            return new SumArticleCategoryTimeModelResult(
                _workorderRepository.SumArticleCategoryHours(
                    new SumArticleCategoryTimeDto(model)));
        }

        /// <summary>
        /// Nothing is returned, so the caller cannot tell from this call whether any row changed.
        /// </summary>
        public void UpdateStatus(IUpdateStatusModel model)
        {
            _workorderRepository.UpdateStatus(new UpdateStatusDto(model));
        }

        /// <summary>
        /// Returns the repository's answer for this reference within the given company.
        /// </summary>
        public bool CheckIfWorkorderExists(string orderReference, int company)
        {
            return _workorderRepository.CheckIfWorkorderExists(orderReference, company);
        }
        
        /// <summary>
        /// Passes the workorder id, external system and external reference to the repository, which
        /// stores them.
        /// </summary>
        public void SetExternalData(int workorderId, string externalSystem, string externalReference)
        {
            _workorderRepository.SetExternalData(workorderId, externalSystem, externalReference);
        }

        #region Private methods.

        /// <summary>
        /// Maps each lowercase export key to an accessor on IWorkorderModelResult; the provider can
        /// then read a field by name. For example, the key "workorder_custom3" applied to an order
        /// returns order.Custom3, boxed as object. There are 67 keys: Custom1 to Custom30,
        /// CustomText1 to CustomText30, and seven core fields. A workorder property that has no key
        /// here cannot be read through this table, and a repeated key would make the collection
        /// initializer throw at runtime.
        /// </summary>
        private static IDictionary<string, Func<IWorkorderModelResult, object>> GetPropertyNameMappings()
        {
            return new Dictionary<string, Func<IWorkorderModelResult, object>>
            {
                {"workorder_custom1", x => x.Custom1 },
                {"workorder_custom2",x => x.Custom2 },
                {"workorder_custom3",x => x.Custom3 },
                {"workorder_custom4",x => x.Custom4 },
                {"workorder_custom5",x => x.Custom5 },
                {"workorder_custom6",x => x.Custom6 },
                {"workorder_custom7",x => x.Custom7 },
                {"workorder_custom8",x => x.Custom8 },
                {"workorder_custom9",x => x.Custom9 },
                {"workorder_custom10",x => x.Custom10 },
                {"workorder_custom11",x => x.Custom11 },
                {"workorder_custom12",x => x.Custom12 },
                {"workorder_custom13",x => x.Custom13 },
                {"workorder_custom14",x => x.Custom14 },
                {"workorder_custom15",x => x.Custom15 },
                {"workorder_custom16",x => x.Custom16 },
                {"workorder_custom17",x => x.Custom17 },
                {"workorder_custom18",x => x.Custom18 },
                {"workorder_custom19",x => x.Custom19 },
                {"workorder_custom20",x => x.Custom20 },
                {"workorder_custom21",x => x.Custom21 },
                {"workorder_custom22",x => x.Custom22 },
                {"workorder_custom23",x => x.Custom23 },
                {"workorder_custom24",x => x.Custom24 },
                {"workorder_custom25",x => x.Custom25 },
                {"workorder_custom26",x => x.Custom26 },
                {"workorder_custom27",x => x.Custom27 },
                {"workorder_custom28",x => x.Custom28 },
                {"workorder_custom29",x => x.Custom29 },
                {"workorder_custom30",x => x.Custom30 },
                {"workorder_customtext1",x => x.CustomText1 },
                {"workorder_customtext2",x => x.CustomText2 },
                {"workorder_customtext3",x => x.CustomText3 },
                {"workorder_customtext4",x => x.CustomText4 },
                {"workorder_customtext5",x => x.CustomText5 },
                {"workorder_customtext6",x => x.CustomText6 },
                {"workorder_customtext7",x => x.CustomText7 },
                {"workorder_customtext8",x => x.CustomText8 },
                {"workorder_customtext9",x => x.CustomText9 },
                {"workorder_customtext10",x => x.CustomText10 },
                {"workorder_customtext11",x => x.CustomText11 },
                {"workorder_customtext12",x => x.CustomText12 },
                {"workorder_customtext13",x => x.CustomText13 },
                {"workorder_customtext14",x => x.CustomText14 },
                {"workorder_customtext15",x => x.CustomText15 },
                {"workorder_customtext16",x => x.CustomText16 },
                {"workorder_customtext17",x => x.CustomText17 },
                {"workorder_customtext18",x => x.CustomText18 },
                {"workorder_customtext19",x => x.CustomText19 },
                {"workorder_customtext20",x => x.CustomText20 },
                {"workorder_customtext21",x => x.CustomText21 },
                {"workorder_customtext22",x => x.CustomText22 },
                {"workorder_customtext23",x => x.CustomText23 },
                {"workorder_customtext24",x => x.CustomText24 },
                {"workorder_customtext25",x => x.CustomText25 },
                {"workorder_customtext26",x => x.CustomText26 },
                {"workorder_customtext27",x => x.CustomText27 },
                {"workorder_customtext28",x => x.CustomText28 },
                {"workorder_customtext29",x => x.CustomText29 },
                {"workorder_customtext30",x => x.CustomText30 },
                {"workorder_externalreference",x => x.ExternalReference },
                {"workorder_id",x => x.Id },
                {"workorder_status", x => x.Status },
                {"workorder_externalsystem", x => x.ExternalSystem },
                {"workorder_company",x => x.Company },
                {"workorder_modified",x => x.Modified },
                {"workorder_comment", x => x.Comment }
            };
        }

        #endregion
    }
}
