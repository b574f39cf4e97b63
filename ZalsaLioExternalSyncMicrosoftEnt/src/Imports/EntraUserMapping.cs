/*
 * Wraps one Entra user so the salesman import service can create or update a salesman from it. The
 * user's Id is the external reference. DefaultMappings pairs each salesman property with a lambda
 * that reads its value from the wrapped user, or from this object's CompanyId and ExternalSystem.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.Constants;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models;


namespace ZalsaLio.ExternalSync.MicrosoftEntra.Imports
{
    internal class EntraUserMapping : ISalesmanDynamicMappingModel<UserModel>, ISalesmanExternalReferenceLookup
    {
        public EntraUserMapping(UserModel salesman)
        {
            Model = salesman;
        }

        public UserModel Model { get; }

        public string ExternalSystem => UsersSync.ExternalSystem;
        /// <summary>
        /// Not taken from the user, so the caller must set it before the mappings are evaluated,
        /// because the COMPANY lambda reads it lazily. UsersSync sets it from config.CompanyId.
        /// </summary>
        public int CompanyId { get; set; } = default!;

        public bool AllowUpdate => true;

        public string ExternalReference => Model.Id.ToString();

        /// <summary>
        /// EMAIL and USERNAME both take UserPrincipalName. STATUS treats a missing AccountEnabled
        /// as enabled: null or true yields 0, and false yields 2. A new list is built on every
        /// read.
        /// </summary>
        public IEnumerable<IDymanicMappingDefaultValue<UserModel>> DefaultMappings => [
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.COMPANY, x => CompanyId),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.NAME, x => x.DisplayName),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.EMAIL, x => x.UserPrincipalName),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.MOBILE, x => x.MobilePhone),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.USERNAME, x => x.UserPrincipalName),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.STATUS, x => x.AccountEnabled.GetValueOrDefault(true) ? 0 : 2),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.ADDRESS1, x => x.StreetAddress),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.POSTCODE, x => x.PostalCode),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.CITY, x => x.City),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.POSITION, x => x.Jobtitle),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.EMPLOYEE_NUMBER, x => x.EmployeeId),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.EXTERNAL_ID, x => x.Id),
            new DymanicMappingDefaultValue<UserModel>(PropertyName.Salesman.EXTERNAL_SYSTEM, x => ExternalSystem),
        ];
    }
}
