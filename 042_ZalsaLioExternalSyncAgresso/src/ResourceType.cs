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
        SyncId = 219
    }
}
