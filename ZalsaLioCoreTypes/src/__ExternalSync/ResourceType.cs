namespace ZalsaLio.Core.Types.__ExternalSync
{
	/// <summary>
	/// Sync job numbers (int_resourcetype) under the names the VB Fortnox handler (TorraNor, as
	/// __ExternalSync.ResourceType) and the factories in ZalsaLioExternalSyncVismaNet,
	/// ZalsaLioExternalSyncVismaEEkonom and ZalsaLioExternalSyncSupplierFrau use. Each number is the one
	/// Enums.ExternalSyncType gives the same job.
	/// </summary>
	public enum ResourceType
	{
		SupplierFraud = 60, // ImportFraudSupplier
		Fortnox3ArticleImport = 66,
		Fortnox3CustomerImport = 67,
		Fortnox3InvoiceImport = 68,
		Fortnox3PriceImport = 69,
		Fortnox3PriceListImport = 70,
		Fortnox3SupplierinvoiceImport = 71,
		Fortnox3VoucherImport = 72,
		Fortnox3VoucherExport = 73, // ExportFortnox3
		Fortnox3MelroroArticleImport = 74, // ImportFortnox3RekylArticle
		Fortnox3SuppliersImport = 76,
		Fortnox3ProfitCentresImport = 77,
		Fortnox3AccountsImport = 78,
		Fortnox3CurrenciesImport = 79,
		Fortnox3ProjectsImport = 80,
		Fortnox3InvoicePaymentImport = 153,
		Fortnox3SupplierinvoicePaymentImport = 154,
		JotDocumentOCR_PDF = 175, // ImportInvoiceFile (TorraNor's InvoiceFileIntegration)
		Fortnox3AllVoucherImport = 312,
		ImportSupplierInvoicePaymentVismaEEkonomi = 279, // ImportVismaeEkonomiV2SupplierInvoicePayment
		ImportArticleVismaEEkonomi = 284, // ImportVismaeEkonomiV2RekylArticle
		ReadBackVismaEEkonomi = 287, // ImportVismaeEkonomiV2ReadbackGuidId
		PriceLists = 368, // ImportVismaNetPriceLists
		DefaultPrices = 378, // ImportVismaNetDefaultPrices
	}
}
