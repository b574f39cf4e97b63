/*
 * Describes the input for importing one salesman. Each column is an IModelValueMappingField typed
 * int? or string, and three properties carry IDynamicQuery sequences. ISalesmanRepository.Import
 * and ImportByExternalReference both take this shape and return an ISalesmanImportDtoResult. Every
 * member is get-only, so whatever implements it must fix its values before handing it to the
 * repository.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicQuery;
using ZalsaLio.Core.Types.ModelValueMapping;

namespace ZalsaLio.Core.Infrastructure.Salesman;

public interface ISalesmanImportDto
{
    /// <summary>
    /// SupervisorQuery and SalesmanQuery are sequences, so an implementation may carry zero, one or
    /// several IDynamicQuery items. Nothing in this contract says how an empty sequence is treated.
    /// </summary>
    IEnumerable<IDynamicQuery> SupervisorQuery { get; }
    IEnumerable<IDynamicQuery> SalesmanQuery { get; }

    /// <summary>
    /// Numeric columns use int? and text columns use string, so a field's type parameter shows
    /// which kind of value its mapping yields. Changing one here changes the contract for every
    /// implementation and for both repository import methods.
    /// </summary>
    IModelValueMappingField<int?> CompanyId { get; }
    IModelValueMappingField<string>  Name { get; }
    IModelValueMappingField<string>  EmployeeNumber { get; }
    IModelValueMappingField<string>  Phone { get; }
    IModelValueMappingField<string>  Email { get; }
    IModelValueMappingField<string>  Username { get; }
    IModelValueMappingField<string>  Mobile { get; }
    IModelValueMappingField<int?>  Group { get; }
    IModelValueMappingField<int?>  SalaryType { get; }
    IModelValueMappingField<int?>  Category { get; }
    IModelValueMappingField<int?>  Deleted { get; }
    IModelValueMappingField<string>  Address { get; }
    IModelValueMappingField<string>  PostalCode { get; }
    IModelValueMappingField<string>  City { get; }
    /// <summary>
    /// Custom1 through Custom30 are thirty int? mappings, and CustomText1 through CustomText30
    /// below are thirty string mappings. The number in the name is the only link between a property
    /// and its slot, so adding or removing one breaks every implementing class.
    /// </summary>
    IModelValueMappingField<int?>  Custom1 { get; }
    IModelValueMappingField<int?>  Custom2 { get; }
    IModelValueMappingField<int?>  Custom3 { get; }
    IModelValueMappingField<int?>  Custom4 { get; }
    IModelValueMappingField<int?>  Custom5 { get; }
    IModelValueMappingField<int?>  Custom6 { get; }
    IModelValueMappingField<int?>  Custom7 { get; }
    IModelValueMappingField<int?>  Custom8 { get; }
    IModelValueMappingField<int?>  Custom9 { get; }
    IModelValueMappingField<int?>  Custom10 { get; }
    IModelValueMappingField<int?>  Custom11 { get; }
    IModelValueMappingField<int?>  Custom12 { get; }
    IModelValueMappingField<int?>  Custom13 { get; }
    IModelValueMappingField<int?>  Custom14 { get; }
    IModelValueMappingField<int?>  Custom15 { get; }
    IModelValueMappingField<int?>  Custom16 { get; }
    IModelValueMappingField<int?>  Custom17 { get; }
    IModelValueMappingField<int?>  Custom18 { get; }
    IModelValueMappingField<int?>  Custom19 { get; }
    IModelValueMappingField<int?>  Custom20 { get; }
    IModelValueMappingField<int?>  Custom21 { get; }
    IModelValueMappingField<int?>  Custom22 { get; }
    IModelValueMappingField<int?>  Custom23 { get; }
    IModelValueMappingField<int?>  Custom24 { get; }
    IModelValueMappingField<int?>  Custom25 { get; }
    IModelValueMappingField<int?>  Custom26 { get; }
    IModelValueMappingField<int?>  Custom27 { get; }
    IModelValueMappingField<int?>  Custom28 { get; }
    IModelValueMappingField<int?>  Custom29 { get; }
    IModelValueMappingField<int?>  Custom30 { get; }
    IModelValueMappingField<string>  CustomText1 { get; }
    IModelValueMappingField<string>  CustomText2 { get; }
    IModelValueMappingField<string>  CustomText3 { get; }    
    IModelValueMappingField<string>  CustomText4 { get; }
    IModelValueMappingField<string>  CustomText5 { get; }
    IModelValueMappingField<string>  CustomText6 { get; }
    IModelValueMappingField<string>  CustomText7 { get; }
    IModelValueMappingField<string>  CustomText8 { get; }
    IModelValueMappingField<string>  CustomText9 { get; }
    IModelValueMappingField<string>  CustomText10 { get; }
    IModelValueMappingField<string>  CustomText11 { get; }
    IModelValueMappingField<string>  CustomText12 { get; }
    IModelValueMappingField<string>  CustomText13 { get; }
    IModelValueMappingField<string>  CustomText14 { get; }
    IModelValueMappingField<string>  CustomText15 { get; }
    IModelValueMappingField<string>  CustomText16 { get; }
    IModelValueMappingField<string>  CustomText17 { get; }
    IModelValueMappingField<string>  CustomText18 { get; }
    IModelValueMappingField<string>  CustomText19 { get; }
    IModelValueMappingField<string>  CustomText20 { get; }
    IModelValueMappingField<string>  CustomText21 { get; }
    IModelValueMappingField<string>  CustomText22 { get; }
    IModelValueMappingField<string>  CustomText23 { get; }
    IModelValueMappingField<string>  CustomText24 { get; }
    IModelValueMappingField<string>  CustomText25 { get; }
    IModelValueMappingField<string>  CustomText26 { get; }
    IModelValueMappingField<string>  CustomText27 { get; }
    IModelValueMappingField<string>  CustomText28 { get; }
    IModelValueMappingField<string>  CustomText29 { get; }
    IModelValueMappingField<string>  CustomText30 { get; }
    /// <summary>
    /// OfficeQueryDefaultValue is the only member that is neither a mapping field nor a query
    /// sequence. It is a plain int?, so it may be null, and how it combines with Office and
    /// OfficeQuery is left to the implementation.
    /// </summary>
    IModelValueMappingField<int?>  Office { get; }
    IEnumerable<IDynamicQuery> OfficeQuery { get; }
    int? OfficeQueryDefaultValue { get; }
    IModelValueMappingField<int?>  Status { get; }
    IModelValueMappingField<string>  Badge { get; }
    IModelValueMappingField<string>  Position { get; }
    IModelValueMappingField<string>  OauthIdentity { get; }
    /// <summary>
    /// Supervisor is a string mapping, unlike the int? mappings for Office and Group.
    /// </summary>
    IModelValueMappingField<string>  Supervisor { get; }
    IModelValueMappingField<string>  QuickLoginHash { get; }
    /// <summary>
    /// ExternalId and ExternalSystem are mapped like any other field here.
    /// ISalesmanRepository.ImportByExternalReference also receives an external system and reference
    /// as separate arguments.
    /// </summary>
    IModelValueMappingField<string>  ExternalId { get; }
    IModelValueMappingField<string>  ExternalSystem { get; }
}
