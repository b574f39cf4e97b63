/*
 * Holds records read from the accounting API as plain settable properties: customers, suppliers,
 * articles, invoices, vouchers, projects, accounts, price lists and terms of payment. A JSON
 * deserializer can fill them by matching property names. Most scalar fields are nullable, so a
 * value missing from the payload stays null instead of becoming zero or false. List results come
 * wrapped in VismaListResponse, whose Meta carries the paging counts. Two small pair classes group
 * a project with its customer and a supplier with its terms of payment. Voucher is the one type
 * with logic: it turns its numeric VoucherType into a one-letter code.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import
{
    /// <summary>
    /// Each AccountNumber field holds the account used for one sales case of this coding. All are
    /// nullable, so a case with no account stays null. ChangedUtc is kept as text and is not parsed
    /// into a date here.
    /// </summary>
    public class ArticleAccountCoding
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string NameEnglish { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// VatRate is text while VatRatePercent is a number, and nothing in this class keeps the
        /// two in step.
        /// </summary>
        public string VatRate { get; set; }
        public bool? IsActive { get; set; }
        public decimal? VatRatePercent { get; set; }
        public int? DomesticSalesSubjectToReversedConstructionVatAccountNumber { get; set; }
        public int? DomesticSalesSubjectToVatAccountNumber { get; set; }
        public int? DomesticSalesVatExemptAccountNumber { get; set; }
        public int? ForeignSalesSubjectToMossAccountNumber { get; set; }
        public int? ForeignSalesSubjectToThirdPartySalesAccountNumber { get; set; }
        public int? ForeignSalesSubjectToVatWithinEuAccountNumber { get; set; }
        public int? ForeignSalesVatExemptOutsideEuAccountNumber { get; set; }
        public int? ForeignSalesVatExemptWithinEuAccountNumber { get; set; }
        public int? DomesticSalesVatCodeExemptAccountNumber { get; set; }
        public string ChangedUtc { get; set; }
    }

    /// <summary>
    /// Amounts come in two sets: the plain totals and the totals in invoice currency. CurrencyRate
    /// is carried alongside them, but nothing here converts one set into the other. InvoiceDate,
    /// DueDate and DeliveryDate are strings, while CreatedUtc and ModifiedUtc are DateTime?, so
    /// callers must parse the string dates themselves.
    /// </summary>
    public class CustomerInvoice
    {
        public string Id { get; set; }
        public bool? EuThirdParty { get; set; }
        public bool? IsCreditInvoice { get; set; }
        public string CurrencyCode { get; set; }
        public decimal? CurrencyRate { get; set; }
        public string CreatedByUserId { get; set; }
        public decimal? TotalAmount { get; set; }
        public decimal? TotalVatAmount { get; set; }
        public decimal? TotalRoundings { get; set; }
        public decimal? TotalAmountInvoiceCurrency { get; set; }
        public decimal? TotalVatAmountInvoiceCurrency { get; set; }
        public decimal? SetOffAmountInvoiceCurrency { get; set; }
        public string CustomerId { get; set; }
        /// <summary>
        /// Rows and VatSpecification have no initializer. They stay null unless the payload or a
        /// caller supplies them, so check for null before iterating.
        /// </summary>
        public CustomerInvoiceRow[] Rows { get; set; }
        public CustomerInvoiceVat[] VatSpecification { get; set; }
        public string InvoiceDate { get; set; }
        public string DueDate { get; set; }
        public string DeliveryDate { get; set; }
        public decimal? RotReducedInvoicingType { get; set; }
        public decimal? RotReducedInvoicingAmount { get; set; }
        public decimal? RotReducedInvoicingPercent { get; set; }
        public string RotReducedInvoicingPropertyName { get; set; }
        public string RotReducedInvoicingOrgNumber { get; set; }
        public SalesDocumentRotRutReductionPerson[] Persons { get; set; }
        public bool? RotReducedInvoicingAutomaticDistribution { get; set; }
        public string ElectronicReference { get; set; }
        public string ElectronicAddress { get; set; }
        public string EdiServiceDelivererId { get; set; }
        public string OurReference { get; set; }
        public string YourReference { get; set; }
        public string BuyersOrderReference { get; set; }
        public string InvoiceCustomerName { get; set; }
        public string InvoiceAddress1 { get; set; }
        public string InvoiceAddress2 { get; set; }
        public string InvoicePostalCode { get; set; }
        public string InvoiceCity { get; set; }
        public string InvoiceCountryCode { get; set; }
        public string DeliveryCustomerName { get; set; }
        public string DeliveryAddress1 { get; set; }
        public string DeliveryAddress2 { get; set; }
        public string DeliveryPostalCode { get; set; }
        public string DeliveryCity { get; set; }
        public string DeliveryCountryCode { get; set; }
        public string DeliveryMethodName { get; set; }
        public string DeliveryTermName { get; set; }
        public string DeliveryMethodCode { get; set; }
        public string DeliveryTermCode { get; set; }
        public bool? CustomerIsPrivatePerson { get; set; }
        public string TermsOfPaymentId { get; set; }
        public string CustomerEmail { get; set; }
        /// <summary>
        /// InvoiceNumber is an int? while CustomerNumber, PaymentReferenceNumber and VoucherNumber
        /// are strings, so these values cannot be compared without a conversion.
        /// </summary>
        public int? InvoiceNumber { get; set; }
        public string CustomerNumber { get; set; }
        public string PaymentReferenceNumber { get; set; }
        public int? RotPropertyType { get; set; }
        public string[] SalesDocumentAttachments { get; set; }
        public bool? HasAutoInvoiceError { get; set; }
        public bool? IsNotDelivered { get; set; }
        public bool? ReverseChargeOnConstructionServices { get; set; }
        public decimal? WorkHouseOtherCosts { get; set; }
        public decimal? RemainingAmount { get; set; }
        public decimal? RemainingAmountInvoiceCurrency { get; set; }
        public string ReferringInvoiceId { get; set; }
        public string CreatedFromOrderId { get; set; }
        public string CreatedFromDraftId { get; set; }
        public string VoucherNumber { get; set; }
        public string VoucherId { get; set; }
        public DateTime? CreatedUtc { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public bool? ReversedConstructionVatInvoicing { get; set; }
        public bool? IncludesVat { get; set; }
        public int? SendType { get; set; }
        public bool? PaymentReminderIssued { get; set; }
    }

    /// <summary>
    /// Every numeric field is nullable, so a row lacking price, quantity or VAT still deserializes.
    /// Code that sums AmountNoVat or multiplies Quantity by UnitPrice has to handle null.
    /// </summary>
    public class CustomerInvoiceRow
    {
        public string Id { get; set; }
        public string ArticleNumber { get; set; }
        public string ArticleId { get; set; }
        public decimal? AmountNoVat { get; set; }
        public decimal? PercentVat { get; set; }
        public int? LineNumber { get; set; }
        public bool? IsTextRow { get; set; }
        public string Text { get; set; }
        public decimal? UnitPrice { get; set; }
        public string UnitAbbreviation { get; set; }
        public string UnitAbbreviationEnglish { get; set; }
        public decimal? DiscountPercentage { get; set; }
        public decimal? Quantity { get; set; }
        public bool? IsWorkCost { get; set; }
        public bool? IsVatFree { get; set; }
        public string CostCenterItemId1 { get; set; }
        public string CostCenterItemId2 { get; set; }
        public string CostCenterItemId3 { get; set; }
        public string UnitId { get; set; }
        public string ProjectId { get; set; }
        public int? WorkCostType { get; set; }
        public decimal? WorkHours { get; set; }
        public decimal? MaterialCosts { get; set; }
    }

    /// <summary>
    /// One entry of an invoice's VatSpecification. It holds the base amount and the VAT amount for
    /// a single VatPercent, both in invoice currency, and any of the three may be null.
    /// </summary>
    public class CustomerInvoiceVat
    {
        public decimal? AmountInvoiceCurrency { get; set; }
        public decimal? VatAmountInvoiceCurrency { get; set; }
        public decimal? VatPercent { get; set; }
    }

    /// <summary>
    /// A one-field wrapper, so a JSON object with a Url property maps onto a type.
    /// </summary>
    public class InvoiceUrl
    {
        public string Url { get; set; }
    }

    /// <summary>
    /// Paging data of a list response. The fields are non-nullable, so a value missing from the
    /// JSON becomes 0 or DateTime.MinValue rather than null. Nothing here computes one count from
    /// another; all four come from the response.
    /// </summary>
    public class Meta
    {
        public int CurrentPage { get; set; }
        public int PageSize { get; set; }
        public int TotalNumberOfPages { get; set; }
        public int TotalNumberOfResults { get; set; }
        /// <summary>
        /// The property type carries no time zone. Whether the value is marked as UTC depends on
        /// how the deserializer treats the incoming date string.
        /// </summary>
        public DateTime ServerTimeUtc { get; set; }
    }

    /// <summary>
    /// One article's net and gross price within one sales price list, identified by the two id
    /// strings. Both prices may be null, and ChangedUtc is text rather than a parsed date.
    /// </summary>
    public class PricePro
    {
        public string SalesPriceListId { get; set; }
        public string ArticleId { get; set; }
        public decimal? NetPrice { get; set; }
        public decimal? GrossPrice { get; set; }
        public string CurrencyCode { get; set; }
        public string ChangedUtc { get; set; }
    }

    /// <summary>
    /// IsStandard and IsActive are nullable. A caller picking a standard or active list must decide
    /// how a missing flag counts.
    /// </summary>
    public class PriceListPro
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public int? Number { get; set; }
        public string CurrencyCode { get; set; }
        public string Note { get; set; }
        public bool? IsStandard { get; set; }
        public bool? IsActive { get; set; }
        public string ChangedUtc { get; set; }
    }

    /// <summary>
    /// CreatedUtc and ChangedUtc are DateTime?, but StockBalanceManuallyChangedUtc and
    /// PurchasePriceManuallyChangedUtc are strings, so the two kinds of timestamp need different
    /// handling. The three stock figures are separate nullable values, and nothing here derives one
    /// from the others.
    /// </summary>
    public class Article
    {
        public bool? IsActive { get; set; }
        public string Number { get; set; }
        public string Name { get; set; }
        public string CodingId { get; set; }
        public string UnitId { get; set; }
        public string Id { get; set; }
        public string NameEnglish { get; set; }
        public decimal? NetPrice { get; set; }
        public decimal? GrossPrice { get; set; }
        public string CodingName { get; set; }
        public string UnitName { get; set; }
        public string UnitAbbreviation { get; set; }
        public decimal? StockBalance { get; set; }
        public string StockBalanceManuallyChangedUtc { get; set; }
        public decimal? StockBalanceReserved { get; set; }
        public decimal? StockBalanceAvailable { get; set; }
        public DateTime? CreatedUtc { get; set; }
        public DateTime? ChangedUtc { get; set; }
        public int? HouseWorkType { get; set; }
        public decimal? PurchasePrice { get; set; }
        public string PurchasePriceManuallyChangedUtc { get; set; }
        public bool? SendToWebshop { get; set; }
        public bool? UsesMoss { get; set; }
        /// <summary>
        /// ArticleLabels has no initializer, so it is null unless the payload or a caller supplies
        /// it.
        /// </summary>
        public Articlelabel[] ArticleLabels { get; set; }
    }

    public class Articlelabel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// A one-field wrapper, so a JSON object with a Code property maps onto a type.
    /// </summary>
    public class Currency
    {
        public string Code { get; set; }
    }

    public class Customerlabel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// TermsOfPaymentId holds an id while TermsOfPayment holds an embedded object. Either may be
    /// null, and nothing here keeps them consistent.
    /// </summary>
    public class Customer
    {
        public string InvoiceCity { get; set; }
        public string InvoicePostalCode { get; set; }
        public string Name { get; set; }
        public string TermsOfPaymentId { get; set; }
        public bool? IsPrivatePerson { get; set; }
        public bool? IsActive { get; set; }
        public string Id { get; set; }
        public string CustomerNumber { get; set; }
        public string CorporateIdentityNumber { get; set; }
        public string ContactPersonEmail { get; set; }
        public string ContactPersonMobile { get; set; }
        public string ContactPersonName { get; set; }
        public string ContactPersonPhone { get; set; }
        public string CurrencyCode { get; set; }
        public string GLN { get; set; }
        public string EmailAddress { get; set; }
        public string InvoiceAddress1 { get; set; }
        public string InvoiceAddress2 { get; set; }
        public string InvoiceCountryCode { get; set; }
        public string DeliveryCustomerName { get; set; }
        public string DeliveryAddress1 { get; set; }
        public string DeliveryAddress2 { get; set; }
        public string DeliveryCity { get; set; }
        public string DeliveryCountryCode { get; set; }
        public string DeliveryPostalCode { get; set; }
        public string DeliveryMethodId { get; set; }
        public string DeliveryTermId { get; set; }
        public string PayToAccountId { get; set; }
        public string Note { get; set; }
        public bool? ReverseChargeOnConstructionServices { get; set; }
        public int? WebshopCustomerNumber { get; set; }
        public string MobilePhone { get; set; }
        public string Telephone { get; set; }
        public Termsofpayment TermsOfPayment { get; set; }
        public string VatNumber { get; set; }
        public string WwwAddress { get; set; }
        public DateTime? LastInvoiceDate { get; set; }
        /// <summary>
        /// DiscountPercentage is a double, unlike the decimal amounts in the other types, so using
        /// it in decimal arithmetic needs an explicit cast.
        /// </summary>
        public double? DiscountPercentage { get; set; }
        public DateTime? ChangedUtc { get; set; }
        public bool? ForceBookkeepVat { get; set; }
        public string EdiGlnNumber { get; set; }
        public string SalesDocumentLanguage { get; set; }
        public string ElectronicAddress { get; set; }
        public string ElectronicReference { get; set; }
        public string EdiServiceDelivererId { get; set; }
        public DateTime? AutoInvoiceActivationEmailSentDate { get; set; }
        public DateTime? AutoInvoiceRegistrationRequestSentDate { get; set; }
        /// <summary>
        /// EmailAddresses is a separate array next to the single EmailAddress, and nothing here
        /// keeps them in step. The array is null unless supplied.
        /// </summary>
        public string[] EmailAddresses { get; set; }
        public Customerlabel[] CustomerLabels { get; set; }
        public bool? IsFutureInvoiceDateAllowed { get; set; }
        public int? PropertyType { get; set; }
        public string PropertyReference { get; set; }
    }

    /// <summary>
    /// Number is a string here, while SupplierInvoiceRow and VoucherRow carry AccountNumber as an
    /// int. Matching rows to accounts therefore needs a conversion, and a non-numeric Number would
    /// fail to parse.
    /// </summary>
    public class Account
    {
        public string Name { get; set; }
        public string Number { get; set; }
        public string FiscalYearId { get; set; }
        public bool? IsActive { get; set; }
        public string VatCodeId { get; set; }
        public string VatCodeDescription { get; set; }
        public string ReferenceCode { get; set; }
        public int? Type { get; set; }
        public string TypeDescription { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public bool? IsProjectAllowed { get; set; }
        public bool? IsCostCenterAllowed { get; set; }
        public bool? IsBlockedForManualBooking { get; set; }
    }

    /// <summary>
    /// A read-only request value. The constructor fixes the company id and the external-system
    /// name, and the get-only properties expose them without allowing later changes.
    /// </summary>
    public class GetTokenDto : IGetTokenDto
    {
        public int CompanyId { get; }
        public string ExternalSystem { get; }

        public GetTokenDto(int companyId, string externalSystem)
        {
            CompanyId = companyId;
            ExternalSystem = externalSystem;
        }
    }

    /// <summary>
    /// Items holds the entries of this centre and is null unless supplied. Each entry carries its
    /// own IsActive flag, apart from the centre's own.
    /// </summary>
    public class ProfitCentre
    {
        public string Name { get; set; }
        public int? Number { get; set; }
        public bool? IsActive { get; set; }
        public ProfitCentreItem[] Items { get; set; }
        public string Id { get; set; }
    }

    public class ProfitCentreItem
    {
        public string CostCenterId { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string ShortName { get; set; }
        public bool? IsActive { get; set; }
        public DateTime? CreatedUtc { get; set; }
    }

    /// <summary>
    /// StartDate is a non-nullable DateTime, so a project without one deserializes to
    /// DateTime.MinValue. A missing EndDate stays null.
    /// </summary>
    public class Project
    {
        public string Id { get; set; }
        public string Number { get; set; }
        public string Name { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public string CustomerId { get; set; }
        public string CustomerName { get; set; }
        public string Notes { get; set; }
        public int? Status { get; set; }
        public DateTime? ModifiedUtc { get; set; }
    }

    /// <summary>
    /// Pairs a project with a customer. The constructor stores both as given, with no null check,
    /// and the setters allow either to be replaced later.
    /// </summary>
    public class ProjectAndCustomer
    {
        public ProjectAndCustomer(Project project, Customer customer)
        {
            Project = project;
            Customer = customer;
        }
        public Project Project { get; set; }
        public Customer Customer { get; set; }
    }

    /// <summary>
    /// Each entry pairs an identity string with the amount attributed to it. The amount may be
    /// null.
    /// </summary>
    public class SalesDocumentRotRutReductionPerson
    {
        public string Ssn { get; set; }
        public decimal? Amount { get; set; }
    }

    /// <summary>
    /// Bank details are spread over several optional fields: account number, BBAN, IBAN, BIC,
    /// bankgiro and plusgiro. Each may be null on its own, and nothing here chooses between them.
    /// </summary>
    public class Supplier
    {
        public string Name { get; set; }
        public string TermsOfPaymentId { get; set; }
        public string Id { get; set; }
        public string SupplierNumber { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public bool? AutomaticPaymentService { get; set; }
        public string BankAccountNumber { get; set; }
        public string BankBban { get; set; }
        public string BankBic { get; set; }
        public string BankCode { get; set; }
        public string BankCountryCode { get; set; }
        public string BankgiroNumber { get; set; }
        public string BankIban { get; set; }
        public string BankName { get; set; }
        public string City { get; set; }
        public string ContactPersonEmail { get; set; }
        public string ContactPersonMobile { get; set; }
        public string ContactPersonName { get; set; }
        public string ContactPersonPhone { get; set; }
        public string CorporateIdentityNumber { get; set; }
        public string CountryCode { get; set; }
        public DateTime? CreatedUtc { get; set; }
        public string CurrencyCode { get; set; }
        public string EmailAddress { get; set; }
        public string MobilePhone { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public string Note { get; set; }
        public string PlusgiroNumber { get; set; }
        public string PostalCode { get; set; }
        public string Telephone { get; set; }
        public string VatNumber { get; set; }
        public string WwwAddress { get; set; }
        public int? BankFeeCode { get; set; }
        public string PayFromBankAccountId { get; set; }
        public string ForeignPaymentCodeId { get; set; }
        public bool? UsesPaymentReferenceNumbers { get; set; }
        public bool? IsActive { get; set; }
        public bool? SelfEmployedWithoutFixedAddress { get; set; }
    }

    /// <summary>
    /// Pairs a supplier with a terms-of-payment object, stored as given by the constructor without
    /// null checks. The Termsofpayment property keeps the casing of its type name.
    /// </summary>
    public class SupplierAndTermsofpayment
    {
        public Supplier Supplier { get; set; }
        public Termsofpayment Termsofpayment { get; set; }
        public SupplierAndTermsofpayment(Supplier supplier, Termsofpayment termsofpayment)
        {
            Supplier = supplier;
            Termsofpayment = termsofpayment;
        }
    }

    /// <summary>
    /// TotalAmount and CreatedUtc are non-nullable, so if they are missing from the payload they
    /// become 0 and DateTime.MinValue. The VAT, currency and remaining-amount fields are nullable
    /// and stay null instead.
    /// </summary>
    public class SupplierInvoice
    {
        /// <summary>
        /// Leverarandorens id
        /// </summary>
        public string SupplierId { get; set; }
        /// <summary>
        /// Leverarandorens fakturanummer
        /// </summary>
        public string InvoiceNumber { get; set; }
        /// <summary>
        /// Totalsumma
        /// </summary>
        public decimal TotalAmount { get; set; }
        /// <summary>
        /// Leverantorsfakturans id
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        /// Leverantorens (foretagets) bankkontos id
        /// </summary>
        public string BankAccountId { get; set; }
        /// <summary>
        /// Fakturadatum, YYYY-MM-DD
        /// </summary>
        public string InvoiceDate { get; set; }
        /// <summary>
        /// Betalningsdatum, YYYY-MM-DD
        /// </summary>
        public string PaymentDate { get; set; }
        /// <summary>
        /// Forfallodatum, YYYY-MM-DD
        /// </summary>
        public string DueDate { get; set; }
        /// <summary>
        /// Vat and the three rate buckets are separate nullable values, and nothing here checks
        /// that the buckets add up to Vat.
        /// </summary>
        public decimal? Vat { get; set; }
        public decimal? VatHigh { get; set; }
        public decimal? VatMedium { get; set; }
        public decimal? VatLow { get; set; }
        public bool? IsCreditInvoice { get; set; }
        public string CurrencyCode { get; set; }
        public decimal? CurrencyRate { get; set; }
        public string OcrNumber { get; set; }
        public string Message { get; set; }
        public DateTime CreatedUtc { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public string PlusGiroNumber { get; set; }
        public string BankGiroNumber { get; set; }
        /// <summary>
        /// Rows is null unless supplied, so check it before looping.
        /// </summary>
        public SupplierInvoiceRow[] Rows { get; set; }
        public string SupplierName { get; set; }
        public string SupplierNumber { get; set; }
        public bool? IsQuickInvoice { get; set; }
        public bool? IsDomestic { get; set; }
        public decimal? RemainingAmount { get; set; }
        public decimal? RemainingAmountInvoiceCurrency { get; set; }
        public string VoucherNumber { get; set; }
        public string VoucherId { get; set; }
        public string CreatedFromDraftId { get; set; }
        public bool? SelfEmployedWithoutFixedAddress { get; set; }
        /// <summary>
        /// Typed as object[], so each element comes back as whatever the JSON library builds for an
        /// untyped value, not as a model class from these files.
        /// </summary>
        public object[] AllocationPeriods { get; set; }
        public bool? AutoCreditDebitPairing { get; set; }
        public string[] Attachments { get; set; }
        public decimal? SetOffAmountInvoiceCurrency { get; set; }
        public int? Status { get; set; }
        public bool? SkipSendToBank { get; set; }
    }

    /// <summary>
    /// DebetAmount and CreditAmount are separate nullable fields. DeliveryDate is a string here,
    /// while VoucherRow.DeliveryDate is a DateTime?.
    /// </summary>
    public class SupplierInvoiceRow
    {
        public string Id { get; set; }
        public int? AccountNumber { get; set; }
        public string AccountName { get; set; }
        public string VatCodeId { get; set; }
        public decimal? VatAmount { get; set; }
        public string CostCenterItemId1 { get; set; }
        public string CostCenterItemId2 { get; set; }
        public string CostCenterItemId3 { get; set; }
        public decimal? Quantity { get; set; }
        public decimal? Weight { get; set; }
        public string DeliveryDate { get; set; }
        public int? HarvestYear { get; set; }
        public decimal? DebetAmount { get; set; }
        public decimal? CreditAmount { get; set; }
        public int? LineNumber { get; set; }
        public string ProjectId { get; set; }
        public string TransactionText { get; set; }
    }

    /// <summary>
    /// Generic wrapper for paged list results: Data holds the items of type T and Meta holds the
    /// paging counts. Data has no initializer, so an empty JSON array gives an empty list, and a
    /// missing one gives null.
    /// </summary>
    public class VismaListResponse<T>
    {
        public Meta Meta { get; set; }
        public List<T> Data { get; set; }
    }


    /// <summary>
    /// Rows is null unless supplied. VoucherDate is non-nullable, so a missing value becomes
    /// DateTime.MinValue.
    /// </summary>
    public class Voucher
    {
        public string Id { get; set; }
        public DateTime VoucherDate { get; set; }
        public string VoucherText { get; set; }
        public string NumberAndNumberSeries { get; set; }
        public int? VoucherType { get; set; }
        public string SourceId { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public VoucherRow[] Rows { get; set; }

        /// <summary>
        /// JsonIgnore keeps Newtonsoft from reading or writing this computed value. It is derived
        /// from VoucherType on every read, so it cannot fall out of step with it.
        /// </summary>
        [JsonIgnore]
        public string VoucherTypeTranslated
        {
            get
            {
                return GetVoucherType();
            }
        }

        /// <summary>
        /// Maps VoucherType through the VismaVoucherTypes enum. Two members give "L", two others
        /// give "F", and a null or any other value gives an empty string.
        /// </summary>
        private string GetVoucherType()
        {
            if (!VoucherType.HasValue)
                return string.Empty;

            // Casting an int that matches no enum member does not throw in C#. Such a value falls
            // through to default, so an unknown type from the API yields an empty string.
            switch ((VismaVoucherTypes)VoucherType.Value)
            {
                // Stacked case labels share the single return below them.
                case VismaVoucherTypes.CashCustomerPayment:
                case VismaVoucherTypes.OutgoingCashReceiptPayment:
                    return "L";
                case VismaVoucherTypes.CashSupplierPayment:
                case VismaVoucherTypes.BankReceiptPayment:
                    return "F";
                default:
                    return string.Empty;
            }
        }
    }

    /// <summary>
    /// Ties one document, given by DocumentId and a numeric DocumentType, to a list of attachment
    /// ids. AttachmentIds is null unless supplied.
    /// </summary>
    public class VoucherAttachments
    {
        public string DocumentId { get; set; }
        public int DocumentType { get; set; }
        public string[] AttachmentIds { get; set; }
    }

    /// <summary>
    /// AccountNumber is a non-nullable int, so a row without one deserializes to 0. The Guid
    /// property is Guid.Empty unless it is set.
    /// </summary>
    public class VoucherRow
    {
        public int AccountNumber { get; set; }
        public string AccountDescription { get; set; }
        public decimal? DebitAmount { get; set; }
        public decimal? CreditAmount { get; set; }
        public string TransactionText { get; set; }
        public string CostCenterItemId1 { get; set; }
        public string CostCenterItemId2 { get; set; }
        public string CostCenterItemId3 { get; set; }
        public string VatCodeId { get; set; }
        public string VatCodeAndPercent { get; set; }
        public decimal? Quantity { get; set; }
        public decimal? Weight { get; set; }
        public DateTime? DeliveryDate { get; set; }
        public int? HarvestYear { get; set; }
        public string ProjectId { get; set; }
        public Guid Guid { get; set; }
    }

    /// <summary>
    /// NumberOfDays and the two availability flags are nullable. A caller filtering terms for sales
    /// or purchase must decide how a missing flag counts.
    /// </summary>
    public class Termsofpayment
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string NameEnglish { get; set; }
        public int? NumberOfDays { get; set; }
        public int? TermsOfPaymentTypeId { get; set; }
        public string TermsOfPaymentTypeText { get; set; }
        public bool? AvailableForSales { get; set; }
        public bool? AvailableForPurchase { get; set; }
    }
}
