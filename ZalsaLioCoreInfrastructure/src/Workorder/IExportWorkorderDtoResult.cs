/*
 * Carries one workorder for export: internal id, external reference and system, nullable status
 * and modification time, company, thirty int? and thirty string custom values, completion time and
 * comment. Every member is read-only, and all but Id are nullable types, so an exporter must
 * handle missing values.
 */
using System;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Workorder;

public interface IExportWorkorderDtoResult
{
    int Id { get; }
    string ExternalReference { get; }
    string ExternalSystem { get; }
    WorkorderStatus? Status { get; }
    DateTime? Modified { get; }
    
    int? Company { get; }
    /// <summary>
    /// Custom1 to Custom30 are plain int? values here, whereas ISalesmanImportDto wraps its custom
    /// slots in IModelValueMappingField.
    /// </summary>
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
    /// <summary>
    /// ChangedToCompleted is DateTime?, so, like Modified, it may be null.
    /// </summary>
    DateTime? ChangedToCompleted { get; }
    string Comment { get; }
}
