/*
 * Imports users from the Hantverksdata API as salesmen. It can first narrow the users by two user
 * properties whose filters are set in config. Each remaining user is passed, together with a
 * shared set of default field mappings, to the salesman import service. For every salesman the
 * service returns, it adds company resource access. Only salesmen reported as newly inserted also
 * get the configured default access groups. AddCompanyResourceModel adapts a returned salesman and
 * the config to the shape the access service expects.
 */
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Salesman
{
    public class ImportSalesmanSync : BaseExternalSync 
    {
        private readonly IHantverksdataApi _hantverksdataApi;
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly ImportSalesmanSyncConfig _config;

        public ImportSalesmanSync(
            IHantverksdataApi hantverksdataApi,
            ISalesmanImportService salesmanImportService,
            IAccessService accessService,
            ImportSalesmanSyncConfig config
            )
        {
            _hantverksdataApi = hantverksdataApi;
            _salesmanImportService = salesmanImportService;
            _config = config;
            _accessService = accessService;
        }

        public override IExternalSyncResult Run()
        {
            // The users are materialised once, so both filters and the empty check work on one
            // list; EntreCompanyId comes from Parameter6.
            var users = _hantverksdataApi.GetUsers(_config.EntreCompanyId).ToList();

            // Keeps only users with a property of id 23 whose value is non-empty; a user with a
            // null properties list is dropped, since `?.Any` yields null and null is not `==
            // true`.
            if (_config.RequireMelroroSystem)
            {
                users = users
                    .Where(x => x.properties?.Any(p => p.propertyId == 23 && !string.IsNullOrEmpty(p.propertyValue)) == true)
                    .ToList();
            }

            // A user matches only when a property of id 3 equals CompanyNumber exactly (ordinal
            // string equality); a null or empty CompanyNumber skips this filter.
            if (!string.IsNullOrEmpty(_config.CompanyNumber))
            {
                users = users
                    .Where(x => x.properties?.Any(p => p.propertyId == 3 && p.propertyValue == _config.CompanyNumber) == true)
                    .ToList();
            }

            // Returned when the API gives no users or the filters remove them all, so nothing is
            // imported.
            if (!users.Any())
            {
                return NoChanges();
            }

            // The userDbId feeds the OAuth identity (and the model's external reference). The same
            // userId feeds both the username and the email. salesman_office throws if a user's
            // company is null.
            var defaultMappings = new List<IDymanicMappingDefaultValue<User>>
            {
                new DymanicMappingDefaultValue<User>("salesman_oauthidentity", x => x.userDbId),
                new DymanicMappingDefaultValue<User>("salesman_username", x => x.userId),
                new DymanicMappingDefaultValue<User>("salesman_company", x => _config.CompanyId),
                new DymanicMappingDefaultValue<User>("salesman_office", x => x.company.companyName),
                new DymanicMappingDefaultValue<User>("salesman_mobile", x => x.phoneNumber),
                new DymanicMappingDefaultValue<User>("salesman_email", x => x.userId),
                new DymanicMappingDefaultValue<User>("salesman_name", x => x.userName),
            };

            // Any user reaching this loop makes Run report CompletedWithChanges, even if every
            // import returns null.
            foreach (var user in users)
            {
                var salesman = _salesmanImportService.Import(new SalesmanImportModel(user, _config, defaultMappings));

                if (salesman != null)
                {
                    // Access groups are synchronised only for the Inserted status; any other
                    // status skips that call.
                    if (salesman.ImportStatus == Core.Types.Enums.SalesmanImportStatus.Inserted)
                    {
                        SynchronizeAccessGroups(user, salesman.Id);
                    }

                    // Requested for every non-null result, inserted or not, so it is sent again on
                    // each run.
                    AddCompanyResourceAccess(salesman);
                }
            }

            return CompletedWithChanges();
        }

        private void AddCompanyResourceAccess(ISalesmanImportModelResult salesman)
        {
            _accessService.AddResourceAccess(new AddCompanyResourceModel(salesman, _config));
        }

        private void SynchronizeAccessGroups(User user, int salesmanId)
        {
            // DefaultAccessGroups may be empty when Parameter7 is unset.
            _accessService.SynchronizeAccessGroups(new SynchronizeAccessGroupsModel(salesmanId, _config.DefaultAccessGroups));
        }
    }

    /// <summary>
    /// Links a salesman to the configured company under the property name "company_name"; both ids
    /// are read live from the salesman result and the config.
    /// </summary>
    internal class AddCompanyResourceModel : IAddResourceAccessModel
    {
        private readonly ISalesmanImportModelResult _salesman;
        private readonly ImportSalesmanSyncConfig _config;

        public AddCompanyResourceModel(
            ISalesmanImportModelResult salesman, 
            ImportSalesmanSyncConfig config)
        {
            _salesman = salesman;
            _config = config;
        }

        public int? SalesmanId => _salesman.Id;

        public string PropertyName => "company_name";

        public int? Resource => _config.CompanyId;
    }
}
