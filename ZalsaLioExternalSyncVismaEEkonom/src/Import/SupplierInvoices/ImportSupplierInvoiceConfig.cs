/*
 * Maps an ExternalSyncConfig to import settings: Parameter1 to Parameter4 hold the API URL, client
 * id, secret and identity URL. CompanyId throws when Company is null, and resync status clears
 * FetchFrom so that no start date is passed.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoices
{
	public class ImportSupplierInvoiceConfig
	{
		private readonly ExternalSyncConfig _config;

		public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
		public string BaseUrl => _config.Parameter1;
		public string ClientId => _config.Parameter2;
		public string ClientSecret => _config.Parameter3;
		public string IdentityBaseUrl => _config.Parameter4;
		public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
		
		public DateTime? FetchFrom => Resync ? null : _config.Sync;

		public ImportSupplierInvoiceConfig(ExternalSyncConfig config)
		{
			_config = config;
		}
	}
}
