namespace ZalsaLio.ExternalSync.Agresso
{
	/// <summary>
	/// Numbers are set explicitly, not by declaration order; keep each unique, or two members would
	/// alias.
	/// </summary>
	enum ResourceType
	{
		MelroroArticleImport = 205,                
		ArticleImport = 199,
		CustomerImport = 204,                
		ProjectImport = 200,          
		MelroroProjectImport = 201,   
		PriceImport = 202,                
		PriceListImport = 203,          
		Export = 206,              
        InvoiceImport = 249,
        SupplierImport = 209,
        SupplierInvoiceImport = 214,
        ExportTimereport = 215,        
        SyncId = 219,
        // Jobs this part takes and leaves alone; no source names their numbers, so they take free
        // ones (ExternalSyncType uses none of 207 to 218, nor 243).
        InvoiceExport = 207,
        CurrencyExport = 208,
        InvoiceConstantsExport = 210,
        TaxExport = 211,
        TaxImport = 212,
        CurrencyImport = 213,
        UnitImport = 216,
        MarkupImport = 217,
        PriceRuleImport = 218,
        InvoiceConstansImport = 243
    }
}
