namespace ZalsaLio.Core.Types.__ExternalSync
{
	/// <summary>
	/// The int_resourcetype of an external_sync_config row, as the sync factories in
	/// ZalsaLioExternalSyncBL, ZalsaLioExternalSyncPeppolFTPExp, ZalsaLioExternalSyncMicrosoftEnt and
	/// ZalsaLioExternalSyncVismaEEkonom name it. Each number is the one Enums.ExternalSyncType gives the same job.
	/// </summary>
	public enum ExternalSyncResourceType
	{
		ImportProjects = 256, // ImportBjornLundenProjects
		ImportPrices = 257,
		ImportPriceLists = 258,
		ImportProfitCenters = 262,
		ImportSupplierInvoices = 263,
		ImportInvoices = 264,
		ImportInvoicePayments = 266,
		ImportSupplierInvoicePayments = 267,
		ImportArticles = 283, // ImportBjornLundenRekylArticles: ZalsaLioExternalSyncBL's ImportMelroroArticlesFactory; 255 is ImportArticlesFactory's
		VismaEEkonomiImportSupplier = 269, // ImportVismaeEkonomiV2Suppliers
		VismaEEkonomiImportVoucher = 273, // ImportVismaeEkonomiV2Voucher
		EXPORT_PEPPOL_FTP = 420, // ExportPeppolFtpSftp
		Salesman_MicrosoftEntra = 437, // MicrosoftEntraImportUsers
	}
}
