namespace ZalsaLio.Core.Types.__ExternalSync
{
	/// <summary>
	/// external_sync.int_objecttype as the VB Fortnox export (TorraNor's MelroroFortnox3.SyncHandler) lists the rows it
	/// picks up. The numbers are ZalsaLio's list for the same query (MelroroFortnox3.SyncHandler: 0, 1, 2, 3, 4, 8, 20)
	/// in the same order; 8 is the type skipped when Parameter12 and Parameter13 are both "2".
	/// </summary>
	public enum ObjectType
	{
		Invoice = 0,
		Customer = 1,
		CreditInvoice = 2,
		Voucher = 3,
		InvoicePayment = 4,
		Supplierinvoice = 8,
		SupplierinvoicePayment = 20,
	}
}
