using System.Collections.Generic;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;


namespace ZalsaLio.ExternalSync.MicrosoftEntra.Imports
{
    /// <summary>
    /// Maps one directory user onto the salesman import fields. ExternalReference and the external
    /// id field both come from the user's Id, so repeated imports of the same user carry the same
    /// key.
    /// </summary>
    internal class EntraUserMapping : ISalesmanDynamicMappingModel<UserModel>
    {
        public EntraUserMapping(UserModel salesman)
        {
            Model = salesman;
        }

        public UserModel Model { get; }

        public string ExternalSystem => UsersSync.ExternalSystem;
        /// <summary>
        /// Set by the caller after construction. The company mapping reads it when the mapping is
        /// evaluated, not when the list is built.
        /// </summary>
        public int CompanyId { get; set; } = default!;

        public bool AllowUpdate => true;

        public string ExternalReference => Model.Id.ToString();

        /// <summary>
        /// Status is 0 when AccountEnabled is true or missing, and 2 when it is false. Email and
        /// username both take UserPrincipalName. A new list is built on each read.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<UserModel>> DefaultMappings => [
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_company, x => CompanyId),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_name, x => x.DisplayName),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_email, x => x.UserPrincipalName),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_mobile, x => x.MobilePhone),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_username, x => x.UserPrincipalName),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_status, x => x.AccountEnabled.GetValueOrDefault(true) ? 0 : 2),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_address1, x => x.StreetAddress),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_postcode, x => x.PostalCode),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_city, x => x.City),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_position, x => x.Jobtitle),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_employeenumber, x => x.EmployeeId),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_external_id, x => x.Id),
            new DymanicMappingDefaultValue<UserModel>(SalesmanImportService.MappingsKeys.XXsalesman_external_system, x => ExternalSystem),
        ];
    }
}
