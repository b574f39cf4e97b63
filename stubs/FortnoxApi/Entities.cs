// Stand-in for the vendored Fortnox API library: the entities its callers use, with only the members
// they touch. Property names are the Fortnox JSON field names.
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors;

namespace ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
{
    public class InvoiceAccrual
    {
        public int? InvoiceNumber { get; set; }
        public string Description { get; set; }
        public string StartDate { get; set; }
        public string EndDate { get; set; }
        public string Period { get; set; }
        public decimal? Total { get; set; }
        public int? AccrualAccount { get; set; }
        public int? RevenueAccount { get; set; }
        public bool? VATIncluded { get; set; }
        public List<InvoiceAccrualRow> InvoiceAccrualRows { get; set; }
    }

    public class InvoiceAccrualRow
    {
        public int Account { get; set; }
        public decimal Debit { get; set; }
        public decimal Credit { get; set; }
        public string Project { get; set; }
        public string CostCenter { get; set; }
        public string TransactionInformation { get; set; }
    }

    public class SupplierInvoiceAccrual
    {
        public string AccrualAccount { get; set; }
        public string CostAccount { get; set; }
        public string Description { get; set; }
        public string EndDate { get; set; }
        public SupplierInvoiceAccrualConnector.Period? Period { get; set; }
        public string StartDate { get; set; }
        public string Times { get; set; }
        public string SupplierInvoiceNumber { get; set; }
        public string Total { get; set; }
        public List<SupplierInvoiceAccrualRow> SupplierInvoiceAccrualRows { get; set; } = new List<SupplierInvoiceAccrualRow>();
    }

    public class SupplierInvoiceAccrualRow
    {
        public string Account { get; set; }
        public string CostCenter { get; set; }
        public string Project { get; set; }
        public string Debit { get; set; }
        public string Credit { get; set; }
    }

    public class SupplierInvoice
    {
        public string Cancelled { get; set; }
        public string Comments { get; set; }
        public string Credit { get; set; }
        public string Currency { get; set; }
        public string DueDate { get; set; }
        public string InvoiceDate { get; set; }
        public string InvoiceNumber { get; set; }
        public string OCR { get; set; }
        public List<SupplierInvoiceRow> SupplierInvoiceRows { get; set; } = new List<SupplierInvoiceRow>();
        public string SupplierName { get; set; }
        public string SupplierNumber { get; set; }
        public string Total { get; set; }
        public string VAT { get; set; }
        public string GivenNumber { get; set; }
        public string CurrencyRate { get; set; }
        public string CurrencyUnit { get; set; }
    }

    public class Account
    {
        public string Active { get; set; }
        public AccountConnector.CostCenterSettingsValue? CostCenterSettings { get; set; }
        public string Description { get; set; }
        public AccountConnector.ProjectSettingsValue? ProjectSettings { get; set; }
        public string Number { get; set; }
    }

    public class Article
    {
        public string Active { get; set; }
        public string ConstructionAccount { get; set; }
        public string Description { get; set; }
        public string EAN { get; set; }
        public string EUAccount { get; set; }
        public string EUVATAccount { get; set; }
        public string ExportAccount { get; set; }
        public string Housework { get; set; }
        public string HouseWorkType { get; set; }
        public string Manufacturer { get; set; }
        public string Note { get; set; }
        public string PurchaseAccount { get; set; }
        public string PurchasePrice { get; set; }
        public string QuantityInStock { get; set; }
        public string SalesAccount { get; set; }
        public string Unit { get; set; }
        public string VAT { get; set; }
        public string ArticleNumber { get; set; }
    }

    public class CostCenter
    {
        public string Active { get; set; }
        public string Description { get; set; }
        public string Code { get; set; }
    }

    public class Currency
    {
        public string Code { get; set; }
    }

    public class Customer
    {
        public string Active { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string City { get; set; }
        public string CountryCode { get; set; }
        public DefaultDeliveryTypes DefaultDeliveryTypes { get; set; } = new DefaultDeliveryTypes();
        public string EmailInvoice { get; set; }
        public string Fax { get; set; }
        public string GLN { get; set; }
        public string InvoiceAdministrationFee { get; set; }
        public string Name { get; set; }
        public string OrganisationNumber { get; set; }
        public string Phone1 { get; set; }
        public string Phone2 { get; set; }
        public string PriceList { get; set; }
        public string TermsOfPayment { get; set; }
        public CustomerConnector.Type? Type { get; set; }
        public string VATNumber { get; set; }
        public CustomerConnector.VATType? VATType { get; set; }
        public string YourReference { get; set; }
        public string ZipCode { get; set; }
        public string CustomerNumber { get; set; }
    }

    public class FinancialYear
    {
        public string Id { get; set; }
    }

    public class Invoice
    {
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Cancelled { get; set; }
        public string City { get; set; }
        public string Comments { get; set; }
        public string CostCenter { get; set; }
        public string Credit { get; set; }
        public string CustomerName { get; set; }
        public string CustomerNumber { get; set; }
        public string DueDate { get; set; }
        public InvoiceEDIInformation EDIInformation { get; set; }
        public string Freight { get; set; }
        public string InvoiceDate { get; set; }
        public List<InvoiceRow> InvoiceRows { get; set; } = new List<InvoiceRow>();
        public InvoiceConnector.InvoiceType? InvoiceType { get; set; }
        public string Net { get; set; }
        public string OurReference { get; set; }
        public string PriceList { get; set; }
        public string Project { get; set; }
        public string RoundOff { get; set; }
        public string Sent { get; set; }
        public string TaxReductionType { get; set; }
        public string TermsOfPayment { get; set; }
        public string Total { get; set; }
        public string TotalToPay { get; set; }
        public string TotalVAT { get; set; }
        public string VATIncluded { get; set; }
        public string YourOrderNumber { get; set; }
        public string YourReference { get; set; }
        public string ZipCode { get; set; }
        public string DocumentNumber { get; set; }
    }

    public class InvoicePayment
    {
        public string AmountCurrency { get; set; }
        public string InvoiceNumber { get; set; }
        public string PaymentDate { get; set; }
        public List<InvoiceWriteOff> WriteOffs { get; set; }
        public string Number { get; set; }
    }

    public class Price
    {
        public string PriceList { get; set; }
        [JsonProperty("Price")]
        public string PriceValue { get; set; }
        public string ArticleNumber { get; set; }
    }

    public class PriceList
    {
        public string Description { get; set; }
        public string Code { get; set; }
    }

    public class Project
    {
        public string Comments { get; set; }
        public string Description { get; set; }
        public string EndDate { get; set; }
        public string ProjectLeader { get; set; }
        public string StartDate { get; set; }
        public ProjectConnector.Status? Status { get; set; }
        public string ProjectNumber { get; set; }
    }

    public class Supplier
    {
        public string Active { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string BG { get; set; }
        public string City { get; set; }
        public string Email { get; set; }
        public string Name { get; set; }
        public string OrganisationNumber { get; set; }
        public string OurCustomerNumber { get; set; }
        public string PG { get; set; }
        public string Phone1 { get; set; }
        public string Phone2 { get; set; }
        public string PreDefinedAccount { get; set; }
        public string TermsOfPayment { get; set; }
        public string VisitingAddress { get; set; }
        public string WWW { get; set; }
        public string ZipCode { get; set; }
        public string SupplierNumber { get; set; }
    }

    public class SupplierInvoicePayment
    {
        public string AmountCurrency { get; set; }
        public string InvoiceNumber { get; set; }
        public string PaymentDate { get; set; }
        public string Number { get; set; }
    }

    public class Voucher
    {
        public string Description { get; set; }
        public string ReferenceNumber { get; set; }
        public string ReferenceType { get; set; }
        public string TransactionDate { get; set; }
        public List<VoucherRow> VoucherRows { get; set; }
        public string Year { get; set; }
        public string VoucherSeries { get; set; }
        public string VoucherNumber { get; set; }
    }

    public class VoucherRow
    {
        public string Account { get; set; }
        public string CostCenter { get; set; }
        public string Credit { get; set; }
        public string Debit { get; set; }
        public string Description { get; set; }
        public string Project { get; set; }
        public string Removed { get; set; }
        public string TransactionInformation { get; set; }
    }

    public class InvoiceRow
    {
        public string AccountNumber { get; set; }
        public string ArticleNumber { get; set; }
        public string CostCenter { get; set; }
        public string DeliveredQuantity { get; set; }
        public string Description { get; set; }
        public string Discount { get; set; }
        public InvoiceConnector.DiscountType? DiscountType { get; set; }
        public string HouseWork { get; set; }
        public string HouseWorkHoursToReport { get; set; }
        public string HouseWorkType { get; set; }
        public string Price { get; set; }
        public string Project { get; set; }
        public string Total { get; set; }
        public string TotalExcludingVAT { get; set; }
        public string Unit { get; set; }
        public string VAT { get; set; }
    }

    public class SupplierInvoiceRow
    {
        public string Account { get; set; }
        public string AccountDescription { get; set; }
        public string Code { get; set; }
        public string CostCenter { get; set; }
        public string Credit { get; set; }
        public string CreditCurrency { get; set; }
        public string Debit { get; set; }
        public string DebitCurrency { get; set; }
        public string Project { get; set; }
        public string Total { get; set; }
    }

    public class InvoiceWriteOff
    {
        public string Amount { get; set; }
    }

    public class InvoiceEDIInformation
    {
        public string EDIYourElectronicReference { get; set; }
        public string EDIOurElectronicReference { get; set; }
    }

    public class DefaultDeliveryTypes
    {
        public CustomerConnector.DefaultInvoiceDeliveryType? Invoice { get; set; }
    }

    public class LockedPeriod
    {
        public string EndDate { get; set; }
    }

    public enum EntityType
    {
        [EnumMember(Value = "F")] Invoice,
        [EnumMember(Value = "O")] Order,
        [EnumMember(Value = "OF")] Offer,
    }

    public class InvoiceFileConnection
    {
        public string EntityId { get; set; }
        public string FileId { get; set; }
        public bool? IncludeOnSend { get; set; }
        public EntityType? EntityType { get; set; }
    }

    public class SupplierInvoiceFileConnection
    {
        public string FileId { get; set; }
        public string SupplierInvoiceNumber { get; set; }
    }

    /// <summary>An archive folder: Files.File lists its files.</summary>
    public class Folder
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [JsonProperty("Files")]
        public List<File> FileList { get; set; }
        [JsonIgnore]
        public FolderFiles Files => new FolderFiles { File = FileList ?? new List<File>() };
    }

    public class FolderFiles
    {
        public List<File> File { get; set; }
    }

    public class File
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string ArchiveFileId { get; set; }
    }

    public class InvoicePaymentSubsets
    {
    }

    public class ProjectSubsets
    {
    }

    public class AccountSubset
    {
        public string Number { get; set; }
    }

    public class ArticleSubset
    {
        public string ArticleNumber { get; set; }
        public string Description { get; set; }
        public string DisposableQuantity { get; set; }
        public string EAN { get; set; }
        public string Housework { get; set; }
        public string PurchasePrice { get; set; }
        public string QuantityInStock { get; set; }
        public string ReservedQuantity { get; set; }
        public string StockPlace { get; set; }
        public string StockValue { get; set; }
        public string Unit { get; set; }
        [JsonProperty("@url")]
        public string url { get; set; }
        public string WebshopArticle { get; set; }
    }

    public class CostCenterSubset
    {
        public string Code { get; set; }
    }

    public class CurrencySubset
    {
        public string Code { get; set; }
    }

    public class CustomerSubset
    {
        public string CustomerNumber { get; set; }
    }

    public class FinancialYearSubset
    {
        public string Id { get; set; }
    }

    public class InvoiceSubset
    {
        public string DocumentNumber { get; set; }
        public string NoxFinans { get; set; }
    }

    public class InvoiceAccrualSubset
    {
    }

    public class InvoicePaymentSubset
    {
        public string Number { get; set; }
    }

    public class PriceSubset
    {
        public string ArticleNumber { get; set; }
        public string FromQuantity { get; set; }
        public string Price { get; set; }
        public string PriceList { get; set; }
        [JsonProperty("@url")]
        public string url { get; set; }
    }

    public class PriceListSubset
    {
        public string Code { get; set; }
    }

    public class ProjectSubset
    {
        public string ProjectNumber { get; set; }
    }

    public class SupplierSubset
    {
        public string SupplierNumber { get; set; }
    }

    public class SupplierInvoiceSubset
    {
        public string GivenNumber { get; set; }
    }

    public class SupplierInvoiceAccrualSubset
    {
    }

    public class SupplierInvoicePaymentSubset
    {
        public string Number { get; set; }
    }

    public class VoucherSubset
    {
        public string VoucherNumber { get; set; }
        public string VoucherSeries { get; set; }
    }

    public class Accounts : EntityCollection<AccountSubset>
    {
        public List<AccountSubset> AccountSubset => Items;
    }

    public class Articles : EntityCollection<ArticleSubset>
    {
        public List<ArticleSubset> ArticleSubset => Items;
    }

    public class CostCenters : EntityCollection<CostCenterSubset>
    {
        public List<CostCenterSubset> CostCenterSubset => Items;
    }

    public class Currencies : EntityCollection<CurrencySubset>
    {
        public List<CurrencySubset> CurrencySubset => Items;
    }

    public class Customers : EntityCollection<CustomerSubset>
    {
        public List<CustomerSubset> CustomerSubset => Items;
    }

    public class FinancialYears : EntityCollection<FinancialYearSubset>
    {
        public List<FinancialYearSubset> FinancialYearSubset => Items;
    }

    public class Invoices : EntityCollection<InvoiceSubset>
    {
        public List<InvoiceSubset> InvoiceSubset => Items;
    }

    public class InvoiceAccruals : EntityCollection<InvoiceAccrualSubset>
    {
        public List<InvoiceAccrualSubset> InvoiceAccrualSubset => Items;
    }

    public class InvoicePayments : EntityCollection<InvoicePaymentSubset>
    {
        public List<InvoicePaymentSubset> InvoicePaymentSubset => Items;
    }

    public class Prices : EntityCollection<PriceSubset>
    {
        public List<PriceSubset> PriceSubset => Items;
    }

    public class PriceLists : EntityCollection<PriceListSubset>
    {
        public List<PriceListSubset> PriceListSubset => Items;
    }

    public class Projects : EntityCollection<ProjectSubset>
    {
        public List<ProjectSubset> ProjectSubset => Items;
    }

    public class Suppliers : EntityCollection<SupplierSubset>
    {
        public List<SupplierSubset> SupplierSubset => Items;
    }

    public class SupplierInvoices : EntityCollection<SupplierInvoiceSubset>
    {
        public List<SupplierInvoiceSubset> SupplierInvoiceSubset => Items;
    }

    public class SupplierInvoiceAccruals : EntityCollection<SupplierInvoiceAccrualSubset>
    {
        public List<SupplierInvoiceAccrualSubset> SupplierInvoiceAccrualSubset => Items;
    }

    public class SupplierInvoicePayments : EntityCollection<SupplierInvoicePaymentSubset>
    {
        public List<SupplierInvoicePaymentSubset> SupplierInvoicePaymentSubset => Items;
    }

    public class Vouchers : EntityCollection<VoucherSubset>
    {
        public List<VoucherSubset> VoucherSubset => Items;
    }
}
