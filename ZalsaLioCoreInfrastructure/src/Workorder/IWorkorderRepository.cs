/*
 * Declares the workorder data operations that the DTO interfaces in this namespace feed and
 * return. Writes add comments, update a status, attach external system data and import a
 * workorder. Reads look workorders up by identifier or external reference, sum hours, and pull
 * external changes through the Updates, ByStatuses and NewTimeReports queries, whose input DTOs
 * carry a FetchFrom date. Every member is synchronous except ListAllOpenNumbers, which returns a
 * Task and takes a CancellationToken.
 */
using ZalsaLio.Core.Types.Models;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.ReferenceSegments;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IWorkorderRepository
    {      
        /// <summary>
        /// The two AddComment overloads are chosen at compile time by the static type of the DTO
        /// passed in.
        /// </summary>
        void AddComment(IAddWorkorderCommentDto dto);
        void AddComment(IAddExternalWorkorderCommentDto dto);        
        void UpdateStatus(IUpdateStatusDto updateStatusDto);
        /// <summary>
        /// The workorder identifier is passed as a string here and paired with a company, while
        /// UpdateStatus and SetExternalData take a numeric id.
        /// </summary>
        bool CheckIfWorkorderExists(string workorderID, int companyID);
        IReferenceSegments FindById(string id);
        ILastTimeReportDtoResult GetLastTimeReport(ILastTimeReportDto dto);
        List<TimeReportModel> GetCertifiedTimeReports(int workorderId);
        IWorkorderImportDtoResult Import(IWorkorderImportDto workorderImport);
        IExternalReferenceDtoResult GetIdByExtReference(string id, int company);       
        IExternalWorkorderCommentUpdatesDtoResult GetLatestSystemComment(int id);        
        ISumArticleCategoryTimeDtoResult SumArticleCategoryHours(ISumArticleCategoryTimeDto dto);
        IEnumerable<IExportWorkorderDtoResult> GetModifiedWorkorderStatus(IWorkorderQueryDto dto);
        IEnumerable<IExternalReferenceDtoResult> GetExternalReferences(IExternalReferencesDto dto);
        IEnumerable<ITimeReportDtoResult> GetExternalWorkorderNewTimeReports(IExternalWorkorderNewTimeReportsDto dto);
        IEnumerable<IExternalWorkorderUpdatesDtoResult> GetExternalWorkorderUpdates(IExternalWorkorderUpdatesDto dto);
        IEnumerable<IExternalWorkorderUpdatesDtoResult> GetExternalWorkordersByStatuses(IGetExternalWorkordersByStatusesDto byStatusesDto);
        IEnumerable<IExternalWorkorderCommentUpdatesDtoResult> GetExternalWorkorderCommentsUpdates(IExternalWorkorderCommentUpdatesDto dto);
        void SetExternalData(int workorderId, string externalSystem, string externalReference);
        Task<List<int>> ListAllOpenNumbers(int companyId, CancellationToken cancellationToken);
    }
}
