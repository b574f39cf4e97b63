/*
 * Imports Next salesmen into the local salesman store for one configured company and then grants
 * them access. Run fetches salesmen changed since FetchFrom and reduces them to one record per
 * email. It passes each record to ISalesmanImportService as a NextSalesmanMapping. Each import
 * that reports Success is given the configured default access groups and a company resource grant
 * through IAccessService, using the small model classes below. Failed imports and imports that
 * return a warning are counted, and the counts are reported as an error on the completed result.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Access;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.DynamicMapping;
using ZalsaLio.Core.Types.DynamicMapping.ImportDefaultMapping;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Next.ApiClient;

namespace ZalsaLio.ExternalSync.Next.Imports.Salesman
{
    public class SalesmanSync : BaseExternalSync
    {
        private readonly INextApiClient _nextApi;
        private readonly ISalesmanImportService _salesmanImportService;
        private readonly IAccessService _accessService;
        private readonly SalesmanSyncConfig _config;
        private readonly ILogger<SalesmanSync> _logger;

        public SalesmanSync(INextApiClient api, ISalesmanImportService salesmanImportService,
            IAccessService accessService, SalesmanSyncConfig config, ILogger<SalesmanSync> logger)
        {
            _nextApi = api;
            _salesmanImportService = salesmanImportService;
            _accessService = accessService;
            _config = config;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            // Blank emails are dropped. An email is kept only if every user sharing it changed
            // after FetchFrom. Sorting on Active descending puts true first, so an active user wins: for
            // an active and an inactive user with the same email, the active one is imported.
            var salesmen = _nextApi
                .GetSalesmen(_config.FetchFrom)
                .Where(x => !string.IsNullOrEmpty(x.Email))
                .GroupBy(x => x.Email).Where(x => x.All(y => y.Changed > _config.FetchFrom))
                .Select(x => x.OrderByDescending(z => z.Active).FirstOrDefault()).ToList();
            // skipped counts Failed imports. duplicates counts imports that did not fail but still
            // returned a warning.
            var skipped = 0;
            var duplicates = 0;
            foreach (var salesman in salesmen)
            {
                var melroroSalesman = _salesmanImportService.Import(new NextSalesmanMapping(salesman)
                {
                    CompanyId = _config.CompanyId
                });
                // The warning is logged before the status check, so a failed import's warning is
                // logged too.
                if (melroroSalesman.Warning != null)
                {
                    _logger.LogWarning("Next.SalesmanSync: company {CompanyId}, Next user {NextId}: {Warning}",
                        _config.CompanyId, salesman.Id, melroroSalesman.Warning);
                }

                if (melroroSalesman.ImportStatus == SalesmanImportStatus.Failed)
                {
                    skipped++;
                    continue;
                }

                // This is only reached after the Failed check, so a failed result that has a
                // warning counts as skipped, not as a duplicate.
                if (melroroSalesman.Warning != null)
                    duplicates++;

                // Access is granted only on Success, with the groups first and then the company
                // resource. Any other status that is not Failed gets no access changes.
                if (melroroSalesman.ImportStatus == SalesmanImportStatus.Success)
                {
                    SynchronizeAccessGroups(melroroSalesman.Id);

                    AddCompanyResourceAccess(melroroSalesman);
                }
            }

            // Completion depends on whether any salesmen survived the filter, even if every import
            // then failed. For example, 2 failed and 1 warned import give "2 Next users skipped
            // ..., 1 Next users with more than one Melroro user".
            return Completed(salesmen.Any(), options =>
            {
                options.SyncTimeFromRunStart();
                if (skipped > 0 || duplicates > 0)
                {
                    options.ReportError(
                        $"{skipped} Next users skipped (ambiguous employee number), {duplicates} Next users with more than one Melroro user. See Seq.");
                }
            });
        }

        /// <summary>
        /// A new list is built from DefaultAccessGroups on every call, so each imported salesman is
        /// synchronized against the same configured group list.
        /// </summary>
        private void SynchronizeAccessGroups(int melroroSalesmanId)
        {
            var accessGroups = new List<string>();
            accessGroups.AddRange(_config.DefaultAccessGroups);
            _accessService.SynchronizeAccessGroups(new SynchronizeAccessGroupsModel(melroroSalesmanId, accessGroups));
        }
        
        private void AddCompanyResourceAccess(ISalesmanImportModelResult melroroSalesman)
        {
            _accessService.AddResourceAccess(new AddCompanyResourceModel(melroroSalesman, _config));
        }
    }

    /// <summary>
    /// Carries a salesman id and its group names into IAccessService.SynchronizeAccessGroups.
    /// </summary>
    internal class SynchronizeAccessGroupsModel : ISynchronizeAccessGroupsModel
    {
        public SynchronizeAccessGroupsModel(int salesmanId, IEnumerable<string> accessGroups)
        {
            SalesmanId = salesmanId;
            AccessGroups = accessGroups;
        }

        public IEnumerable<string> AccessGroups { get; }
        public int SalesmanId { get; }
    }

    /// <summary>
    /// Gives the dynamic mapping a Next record, fixed as external system "Next". Its reference is
    /// the Next id as text, so Id 42 becomes "42", and the company comes from the config.
    /// </summary>
    internal class SalesmanDynamicMappingModel : ISalesmanDynamicMappingModel<NextSalesman>
    {
        private readonly SalesmanSyncConfig _config;

        public SalesmanDynamicMappingModel(SalesmanSyncConfig config, NextSalesman user, DymanicMappingDefaultValue<NextSalesman>[] defaultMappings)
        {
            _config = config;
            Model = user;
            DefaultMappings = defaultMappings;
        }

        public NextSalesman Model { get; }
        public string ExternalSystem { get; } = "Next";
        public IEnumerable<IDymanicMappingDefaultValue<NextSalesman>> DefaultMappings { get; }
        public string ExternalReference => Model.Id.ToString();
        public int CompanyId => _config.CompanyId;
    }

    /// <summary>
    /// Describes a resource grant whose property is "company_name" and whose resource is the
    /// configured CompanyId. SalesmanId is read from the import result each time it is accessed.
    /// </summary>
    internal class AddCompanyResourceModel : IAddResourceAccessModel
    {
        private readonly ISalesmanImportModelResult _salesman;
        private readonly SalesmanSyncConfig _config;

        public AddCompanyResourceModel(ISalesmanImportModelResult salesman, SalesmanSyncConfig config)
        {
            _salesman = salesman;
            _config = config;
        }
        
        public int? SalesmanId => _salesman.Id;
        public string PropertyName => "company_name";
        public int? Resource => _config.CompanyId;
    }
}
