/*
 * Declares the workorder service for syncing with external systems, along with its models. Several
 * queries take a company id, an external-system name and an optional FetchFrom time, and return
 * rows carrying the external reference. New time reports instead use a required FetchFrom and no
 * company. Comments can be added either by internal workorder id or by external system and
 * reference. ExportAs pairs a query of dynamic queries and default mappings with a caller-chosen
 * result type T.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Models;

namespace ZalsaLio.Core.Services.Workorder;

public interface IWorkorderService
{
    IEnumerable<IExternalWorkorderUpdatesModelResult> GetExternalWorkorderUpdates(IExternalWorkorderUpdatesModel model);
    IEnumerable<IExternalWorkorderCommentUpdatesModelResult> GetExternalWorkorderCommentUpdates(IExternalWorkorderCommentUpdatesModel model);
    IExternalWorkorderCommentUpdatesModelResult GetLatestSystemComment(int id);
    ILastTimeReportModelResult GetLastTimeReport(ILastTimeReportModel model);
    /// <summary>
    /// The only method here returning a concrete List, so its result is fully materialized when
    /// returned.
    /// </summary>
    List<TimeReportModel> GetCertifiedTimeReports(int workorderId);
    /// <summary>
    /// The two overloads differ by model: this one targets a workorder by internal id, the next by
    /// external system plus external reference. Both carry SystemGenerated and an optional
    /// salesman.
    /// </summary>
    void AddComment(IAddWorkorderCommentModel model);
    void AddComment(IAddExternalWorkorderCommentModel model);
    IEnumerable<ITimeReportModelResult> GetExternalWorkorderNewTimeReports(IExternalWorkorderNewTimeReportsModel model);
    IEnumerable<IExternalReferenceModelResult> GetExternalReferences(IExternalReferencesModel model);
    /// <summary>
    /// Returns a single interface reference, so a missing match can only be signalled by null or an
    /// exception.
    /// </summary>
    IExternalReferenceModelResult GetIdByExternalReference(string externalId, int company);
    IEnumerable<IExportAsModelResult<T>> ExportAs<T>(IExportAsModel model);
    IEnumerable<IWorkorderModelResult> GetUpdatedWorkorderStatus<T>(IExportAsModel model);
    IEnumerable<IExternalWorkorderUpdatesModelResult> GetExternalWorkordersByStatuses(IGetExternalWorkordersByStatusesModel model);
    ISumArticleCategoryTimeModelResult SumArticleCategoryHours(ISumArticleCategoryTimeModel model);
    void UpdateStatus(IUpdateStatusModel model);
    /// <summary>
    /// Like the project lookup, this answers only true or false and returns no id.
    /// </summary>
    bool CheckIfWorkorderExists(string orderReference, int company);
    /// <summary>
    /// Writes the external system and reference for one workorder id in a single call. This is the
    /// same pair that AddExternal comments and the external-reference models carry.
    /// </summary>
    void SetExternalData(int workorderId, string externalSystem, string externalReference);
}

public interface IAddWorkorderCommentModel
{
    int Id { get; }
    string Comment { get; }
    int? Salesman { get; }
    bool SystemGenerated { get; }
}

public interface IAddExternalWorkorderCommentModel
{
    string ExternalSystem { get; }
    string ExternalReference { get; }
    string Comment { get; }
    int? SalesmanId { get; }
    bool SystemGenerated { get; }
}

public interface IExportAsModel
{
    IWorkorderQueryModel Query { get; }
    IEnumerable<IDynamicExportDefaultMapping<IWorkorderModelResult>> DefaultMappings { get; }
    string ExternalSystem { get; }
}

/// <summary>
/// Project declares a separate interface of this name carrying ProjectId. Code importing both
/// namespaces must qualify the name.
/// </summary>
public interface IExportAsModelResult<T>
{
    T ExportResult { get; }
    int WorkorderId { get; }
}

public interface IWorkorderQueryModel
{
    IEnumerable<IDynamicQuery> DynamicQueries { get; }
}

/// <summary>
/// WorkorderImport declares a different IWorkorderModelResult that holds only Id. The custom fields
/// here run 1 to 30, as they do for projects.
/// </summary>
public interface IWorkorderModelResult
{
    int Id { get; }
    string ExternalReference { get; }
    string ExternalSystem { get; }
    DateTime? Modified { get; }
    WorkorderStatus? Status { get; }
    int? Company { get; }
    DateTime? ChangedToCompleted { get; }
    int? Custom1 { get; }
    int? Custom2 { get; }
    int? Custom3 { get; }
    int? Custom4 { get; }
    int? Custom5 { get; }
    int? Custom6 { get; }
    int? Custom7 { get; }
    int? Custom8 { get; }
    int? Custom9 { get; }
    int? Custom10 { get; }
    int? Custom11 { get; }
    int? Custom12 { get; }
    int? Custom13 { get; }
    int? Custom14 { get; }
    int? Custom15 { get; }
    int? Custom16 { get; }
    int? Custom17 { get; }
    int? Custom18 { get; }
    int? Custom19 { get; }
    int? Custom20 { get; }
    int? Custom21 { get; }
    int? Custom22 { get; }
    int? Custom23 { get; }
    int? Custom24 { get; }
    int? Custom25 { get; }
    int? Custom26 { get; }
    int? Custom27 { get; }
    int? Custom28 { get; }
    int? Custom29 { get; }
    int? Custom30 { get; }
    string CustomText1 { get; }
    string CustomText2 { get; }
    string CustomText3 { get; }
    string CustomText4 { get; }
    string CustomText5 { get; }
    string CustomText6 { get; }
    string CustomText7 { get; }
    string CustomText8 { get; }
    string CustomText9 { get; }
    string CustomText10 { get; }
    string CustomText11 { get; }
    string CustomText12 { get; }
    string CustomText13 { get; }
    string CustomText14 { get; }
    string CustomText15 { get; }
    string CustomText16 { get; }
    string CustomText17 { get; }
    string CustomText18 { get; }
    string CustomText19 { get; }
    string CustomText20 { get; }
    string CustomText21 { get; }
    string CustomText22 { get; }
    string CustomText23 { get; }
    string CustomText24 { get; }
    string CustomText25 { get; }
    string CustomText26 { get; }
    string CustomText27 { get; }
    string CustomText28 { get; }
    string CustomText29 { get; }
    string CustomText30 { get; }
    string Comment { get; }
}

public interface IExternalReferencesModel
{
    int CompanyId { get; }
    string ExternalSystem { get; }
}

public interface IExternalReferenceModelResult
{
    int WorkorderId { get; }
    string ExternalReference { get; }
    WorkorderStatus Status { get; }
}

public interface IExternalWorkorderCommentUpdatesModel
{
    int CompanyId { get; }
    string ExternalSystem { get; }
    DateTime? FetchFrom { get; }
}

public interface IExternalWorkorderCommentUpdatesModelResult
{
    string ExternalReference { get; }
    string Comment { get; }
    int Id { get; }
    string CommentBy { get; }
}

public interface IExternalWorkorderNewTimeReportsModel
{
    string ExternalSystem { get; }
    /// <summary>
    /// FetchFrom is required here but nullable in the other update models, and this model has no
    /// company id.
    /// </summary>
    DateTime FetchFrom { get; }
}

public interface IExternalWorkorderUpdatesModel
{
    int CompanyId { get; }
    string ExternalSystem { get; }
    DateTime? FetchFrom { get; }
}

public interface IExternalWorkorderUpdatesModelResult
{
    int WorkorderId { get; }
    string ExternalReference { get; }
    WorkorderStatus Status { get; }
}

public interface IGetExternalWorkordersByStatusesModel
{
    int CompanyId { get; }
    string ExternalSystem { get; }
    DateTime? FetchFrom { get; }
    /// <summary>
    /// IncludeStatus and ExcludeStatus may each be null or empty, and nothing in the types stops
    /// one status from appearing in both arrays.
    /// </summary>
    WorkorderStatus[] IncludeStatus { get; }
    WorkorderStatus[] ExcludeStatus { get; }
}

public interface ILastTimeReportModel
{
    int WorkorderId { get; }
}

public interface ILastTimeReportModelResult
{
    string Description { get; }
}

public interface ISumArticleCategoryTimeModel
{
    /// <summary>
    /// ArticleCategory is nullable while WorkorderId is required, so a sum can be requested without
    /// naming a category.
    /// </summary>
    int? ArticleCategory { get; }
    int WorkorderId { get; }
}

public interface ISumArticleCategoryTimeModelResult
{
    decimal TotalHours { get; }
}

public interface ITimeReportModelResult
{
    string ExternalReference { get; }
    string Description { get; }
    DateTime? Date { get; }
    int WorkorderId { get; }
    WorkorderStatus WorkorderStatus { get; }
    int Id { get; }
}

public interface IUpdateStatusModel
{
    int Id { get; }
    WorkorderStatus Status { get; }
}
