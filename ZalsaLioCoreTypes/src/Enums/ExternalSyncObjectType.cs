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
        PROJECT = Project,
        ExportProject = Project,
        CustomerInvoice = Invoice,
        PreInvoice = Invoice, // the VB code writes object type 2 back to preinvoice
        StandardCost = SupplierInvoice,
        SUPPLIER = Supplier,
        SupplierCreate = Supplier,
        // ZalsaLioExternalSyncVismaEEkonom compares these two with ExternalSyncConfig.ResourceType: ExternalSyncType numbers.
        Account = 278, // ImportVismaeEkonomiV2Accounts
        Export = 281, // ExportVismaeEkonomiV2
        // Nothing names a number for these; 11 and 12 are kept by ZalsaLioInfrastructure and so left alone.
        TimeReport_VehicleImportedVoucher = 25,
        ArticleWrite = 26,
        CustomerWrite = 27,
        PriceWrite = 28,
        ProjectWrite = 29,
        InvoiceType = 30,
        WorkorderLine = 31,
        InvoiceInvoice = 32,
        Location = 33,
    }
}
