namespace ZalsaLio.Core.Types.Enums
{
    public enum ExternalSyncObjectType
    {
        Customer = 0,
        Project = 1,
        Invoice = 2,
        SupplierInvoice = 3,
        Supplier = 4,
        AkcsOwner = 5,
        Accrual = 6,
        Workorder = 7,
        TimeReport = 8,
        Voucher = 9,
        Articleorder = 10,
        InvoiceAccrual = 20,
        SalaryReport = 24,
    }
}
