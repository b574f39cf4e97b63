/*
 * Voucher type codes with explicit values. 0 marks an unknown type, and 1, 3 and 4 are not used.
 * As with any C# enum, an integer outside the listed values still casts to this type without
 * error, so a parsed code is not checked by the cast.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;

public enum VismaVoucherTypes
{
    Unknown = 0,
    ManualVoucher = 2,
    BankAccountTransferDeposit = 5,
    BankAccountTransferWithDrawal = 6,
    PurchaseReceipt = 7,
    VatReport = 8,
    SieImport = 9,
    BankTransactionDeposit = 10,
    BankTransactionWithdrawal = 11,
    SupplierInvoiceDebit = 12,
    SupplierInvoiceCredit = 13,
    CustomerInvoiceDebit = 14,
    CustomerInvoiceCredit = 15,
    ClaimOnCardAcquirer = 16,
    TaxReturn = 17,
    AllocationPeriod = 18,
    AllocationPeriodCorrection = 19,
    InventoryEvent = 20,
    EmployerReport = 21,
    Payslip = 22,
    CustomerQuickInvoiceDebit = 23,
    CustomerQuickInvoiceCredit = 24,
    SupplierQuickInvoiceDebit = 25,
    SupplierQuickInvoiceCredit = 26,
    IZettleVoucher = 27,
    CashCustomerPayment = 28,
    OutgoingCashReceiptPayment = 29,
    CashSupplierPayment = 30,
    BankReceiptPayment = 31
}
