/*
 * Builds a voucher import job from a sync config in the same way as the supplier factory. It also
 * passes the injected project segments parser on to ImportVouchers. AppliesTo selects this factory
 * only for the VismaEEkonomiImportVoucher resource type.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.SharedKernel.ProjectSegments;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Vouchers
{
    public class ImportVouchersFactory : IExternalSyncFactory
    {
        private readonly IImportedVoucherService _service;
        private readonly ITokenRepository _repository;
        private readonly IProjectSegmentsParser _parser;


        public ImportVouchersFactory(IImportedVoucherService service, 
                                    ITokenRepository repository,
                                    IProjectSegmentsParser parser)
        {
            _service = service;
            _repository = repository;
            _parser = parser;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportVouchersConfig(syncConfig);
            // Reading CompanyId throws when the config has no company, so Create fails before the
            // repository is built.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _repository, ""); 
            // The repository gets the base URL, the token manager and the client credentials. The
            // service, the config and the parser are passed on unchanged.
            return new ImportVouchers(new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret), _service ,config, _parser);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.VismaEEkonomiImportVoucher;
        }
    }
}
