/*
 * Selects and builds the verification import job for configs of type ImportVismaNetVerifications.
 * Create wraps the config, builds a Visma.net client from it, and passes both to a new
 * ImportVerifications along with the injected voucher service and project-segment parser. Those
 * two injected instances are shared by every job this factory creates.
 */
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Verifications
{
    public class ImportVerificationsFactory : IExternalSyncFactory
    {
        private readonly IImportedVoucherService _service;
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ImportVerificationsFactory(IImportedVoucherService service,
            IProjectSegmentsParser projectSegmentsParser)
        {
            _service = service;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaNetVerifications;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            // Building the config here also parses the excluded batch ranges, once per job.
            var config = new ImportVerificationsConfig(syncConfig);

            var client = new VismaNetApiClient(config);

            // The parser is passed through unchanged so that ImportVerifications can hand it to
            // each line model.
            return new ImportVerifications(config, client, _service, _projectSegmentsParser);
        }
    }
}
