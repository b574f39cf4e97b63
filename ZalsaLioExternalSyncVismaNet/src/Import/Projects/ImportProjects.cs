/*
 * Imports project numbers into the local project store for one company, reading them as
 * subaccounts of the configured project number segment. Run deletes existing imports on a resync,
 * fetches the subaccounts changed since the start point and imports each one.
 */
namespace ZalsaLio.ExternalSync.VismaNet.Import.Projects
{
    using ZalsaLio.Core.SharedKernel.ExternalSync;
    using ZalsaLio.Core.Services.ImportedProject;
    using ZalsaLio.ExternalSync.VismaNet.ApiClient;
    using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

    public class ImportProjects : BaseExternalSync
    {
        private readonly ImportProjectsConfig _config;

        private readonly IVismaNetApiClient _client;

        private readonly IImportedProjectService _service;

        public ImportProjects(ImportProjectsConfig config, IVismaNetApiClient client, IImportedProjectService service)
        {
            _config = config;

            _client = client;

            _service = service;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            var endpoint = new Endpoint(_config.Url, "v1/dimension/subaccount")
            {
                LastModified = _config.FetchFrom,
                SegmentId = _config.ProjectNumberSegmentId,
            };

            var response = _client.Get<SpecificSubAccount>(endpoint).Result;

            // A missing response or subaccount list reports no changes, even on a resync where the
            // deletion above has already happened.
            if (response?.SubAccount == null)
            {
                return NoChanges();
            }

            var importHasChanges = false;
            foreach (var subAccount in response.SubAccount)
            {
                _service.Import(new ImportProjectsModel(_config, subAccount));
                // Any imported subaccount counts as a change, because the service's outcome is not
                // checked.
                importHasChanges = true;
            }

            return Completed(importHasChanges);
        }
    }
}
