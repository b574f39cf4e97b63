/*
 * Settings for the employee import, covering the API base URL and separate import and export
 * client credentials. These credentials match the two authentications the repository's factory
 * model expects. It also holds a non-nullable starting timestamp, company and field identifiers, a
 * resync flag, custom-field filters, and access-group settings.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public interface IImportCatalysOneEmployeeConfig 
    {
        string BaseUrl { get; }
        string ImportClientId { get; }
        string ImportClientSecret { get; }
        DateTime FetchFrom { get; }
        IEnumerable<string> AccessGroupsProperty { get; }
        string ExportClientId { get; }
        string ExportClientSecret { get; }
        int? MelroroFieldId { get; }
        string MelroroFieldName { get; }
        int CompanyId { get; }
        bool Resync { get; }
        string EmployeeNumberField { get; }
        IEnumerable<CustomFieldFilter> CustomFieldFilters { get; }
        IEnumerable<string> DefaultAccessGroups { get; }
        
    }
}
