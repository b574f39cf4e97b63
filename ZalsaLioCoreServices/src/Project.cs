/*
 * Declares the project service contract and its models. Listing takes a query model that holds
 * only a sequence of dynamic queries and returns project rows. ExportAs combines such a query with
 * default mappings over IProjectModelResult and an external-system name, and returns results of a
 * caller-chosen type T, each paired with a project id. Two lookups answer only true or false for a
 * string reference and a company. AddSyncPost passes one IAddSyncPostModel and returns nothing.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Core.Services.Project;

/// <summary>
/// ProjectId is the only non-nullable member. The other fields, including the Executed and
/// Completed timestamps, may be left null by the caller.
/// </summary>
public interface IAddSyncPostModel
{
    string UpdateId { get; }
    int? SalesmanId { get; }
    int? NoRetry { get; }
    DateTime? Executed { get; }
    int? Attempts { get; }
    string DebugData { get; }
    int ProjectId { get; }
    DateTime? Completed { get; }
    string Error { get; }
}

public interface IProjectExportModel
{
    IProjectQueryModel Query { get; }
    /// <summary>
    /// Each default mapping is typed over IProjectModelResult, so a mapping can reach any property
    /// of the project row declared below, including the numbered custom fields.
    /// </summary>
    IEnumerable<IDynamicExportDefaultMapping<IProjectModelResult>> DefaultMappings { get; }
    string ExternalSystem { get; }
}

/// <summary>
/// Custom1 to Custom30 are nullable ints and CustomText1 to CustomText30 are strings, thirty of
/// each. Code that picks them by index must stay within 1 to 30.
/// </summary>
public interface IProjectModelResult
{
    DateTime? Created { get; }
    string Workingsite { get; }
    string ProjectNumber { get; }
    string No { get; }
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
    int? Status { get; }
    int? DebitMethod { get; }
    int? Project0 { get; }
    int? Project1 { get; }
    int? Project2 { get; }
    DateTime? Start { get; }
    string Assigner { get; }
    int? Office { get; }
    int? Company { get; }
    DateTime? Modified { get; }
    string LastInvoice { get; }
    int? Manager { get; }
    string City { get; }
    string PriceList { get; }
    string InvoiceAddress1 { get; }
    string InvoiceAddress2 { get; }
    string InvoicePostCode { get; }
    string InvoiceCity { get; }
    /// <summary>
    /// The status timestamps are Status1, Status2 and Status4 to Status6. There is no Status3
    /// member, so index-based access must skip 3.
    /// </summary>
    DateTime? Status1 { get; }
    DateTime? Status2 { get; }
    DateTime? Status4 { get; }
    DateTime? Status5 { get; }
    DateTime? Status6 { get; }
    string BuyerName { get; }
    string BuyerPhone { get; }
    string Notes { get; }
    string BuyerEmail { get; }
    string InvoiceMarking { get; }
    int? ReOpenedBysupplierInvoice { get; }
    string InvoiceEmail { get; }
    string Corporateno { get; }
    decimal? Latitude { get; }
    decimal? Longitude { get; }
    string Comment { get; }
    int? Price { get; }
    /// <summary>
    /// End is a string while Start is a nullable DateTime, so the two need different handling when
    /// compared or exported.
    /// </summary>
    string End { get; }
    /// <summary>
    /// Id is non-nullable, unlike every other numeric member of this row.
    /// </summary>
    int Id { get; }
    string ManagerName { get; }
}

public interface IProjectQueryModel
{
    IEnumerable<IDynamicQuery> DynamicQueries { get; }
}

public interface IProjectService
{
    IEnumerable<IProjectModelResult> List(IProjectQueryModel model);
    /// <summary>
    /// T has no constraint, so the implementation must be able to produce whatever result type the
    /// caller names.
    /// </summary>
    IEnumerable<IExportAsModelResult<T>> ExportAs<T>(IProjectExportModel model);
    /// <summary>
    /// Both lookups return only a bool, so callers learn whether a project exists but receive no id
    /// back.
    /// </summary>
    bool GetProject(string reference, int company);
    bool CheckIfProjectExists(string strprojectNo, int company);
    void AddSyncPost(IAddSyncPostModel model);
}

/// <summary>
/// The Workorder namespace declares a separate interface of the same name that carries WorkorderId
/// instead. Code that imports both namespaces must qualify the name.
/// </summary>
public interface IExportAsModelResult<T>
{
    T ExportResult { get; }
    int ProjectId { get; }
}
