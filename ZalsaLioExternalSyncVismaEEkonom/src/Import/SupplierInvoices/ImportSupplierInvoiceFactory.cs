/*
 * Builds one supplier-invoice import for each sync config it is given, with a new API repository
 * authenticated through a TokenManager; the service, parser and logger are shared by every import
 * it creates.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices
{
	public class ImportSupplierInvoiceFactory : IExternalSyncFactory
	{
		private readonly IImportedSupplierInvoiceService _service;
		private readonly ITokenRepository _repository;
		private readonly IProjectSegmentsParser _parser;
		private readonly ILogger<ImportSupplierInvoice> _logger;

		public ImportSupplierInvoiceFactory(IImportedSupplierInvoiceService service, ITokenRepository repository, IProjectSegmentsParser parser, ILogger<ImportSupplierInvoice> logger)
		{
			_service = service;
			_repository = repository;
			_parser = parser;
			_logger = logger;
		}

		public IExternalSync Create(ExternalSyncConfig syncConfig)
		{
			var config = new ImportSupplierInvoiceConfig(syncConfig);
			// Reading CompanyId here throws when the config has no company, before any API object
			// is built.
			var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _repository, "");
			return new ImportSupplierInvoice(new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret), _service, _parser, config, _logger);
		}

		/// <summary>
		/// Selected only for configs whose ResourceType is the ImportVismaeEkonomiV2Supplierinvoice
		/// sync type.
		/// </summary>
		public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2Supplierinvoice;
	}
}
