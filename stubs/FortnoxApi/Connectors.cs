// Stand-in for the vendored Fortnox API library: the connectors its callers use, each on its Fortnox
// REST resource, with only the members they call.
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities;

namespace ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors
{
    public class AccountConnector : EntityConnector<Account, Accounts, Sort.By.None>
    {
        public AccountConnector() : base("accounts", e => e.Number) { }
        /// <summary>Positions matter: callers map them to 0, 1 and 2.</summary>
        public enum ProjectSettingsValue { [EnumMember(Value = "ALLOWED")] Allowed, [EnumMember(Value = "MANDATORY")] Inactivated, [EnumMember(Value = "NOTALLOWED")] Locked, ChoiceCanBeMadeAtPostingTime = Allowed, ProjectsAllowed = Inactivated, ProjectsNotAllowed = Locked }
        public enum CostCenterSettingsValue { [EnumMember(Value = "ALLOWED")] Allowed, [EnumMember(Value = "MANDATORY")] Inactivated, [EnumMember(Value = "NOTALLOWED")] Locked, ChoiceCanBeMadeAtPostingTime = Allowed, CostCenterAllowed = Inactivated, CostCenterNotAllowed = Locked }
    }

    public class ArticleConnector : EntityConnector<Article, Articles, Sort.By.Article>
    {
        public ArticleConnector() : base("articles", e => e.ArticleNumber) { }
    }

    public class CostCenterConnector : EntityConnector<CostCenter, CostCenters, Sort.By.None>
    {
        public CostCenterConnector() : base("costcenters", e => e.Code) { }
    }

    public class CurrencyConnector : EntityConnector<Currency, Currencies, Sort.By.None>
    {
        public CurrencyConnector() : base("currencies", e => e.Code) { }
    }

    public class CustomerConnector : EntityConnector<Customer, Customers, Sort.By.Customer>
    {
        public CustomerConnector() : base("customers", e => e.CustomerNumber) { }
        public enum VATType { SEVAT, SEREVERSEDVAT, EUREVERSEDVAT, EUVAT, EXPORT, BYGG = SEREVERSEDVAT }
        public enum Type { PRIVATE, COMPANY, PRIVAT = PRIVATE }
        public enum DefaultInvoiceDeliveryType { PRINT, EMAIL, PRINTSERVICE }
    }

    public class FinancialYearConnector : EntityConnector<FinancialYear, FinancialYears, Sort.By.FinancialYear>
    {
        public FinancialYearConnector() : base("financialyears", e => e.Id) { }
    }

    public class InvoiceConnector : EntityConnector<Invoice, Invoices, Sort.By.Invoice>
    {
        public InvoiceConnector() : base("invoices", e => e.DocumentNumber) { }

        /// <summary>Saves the invoice PDF (GET invoices/{n}/preview) to filePath.</summary>
        public void Preview(string documentNumber, string filePath)
        {
            var bytes = Download(Resource + "/" + E(documentNumber) + "/preview");
            if (bytes != null) System.IO.File.WriteAllBytes(filePath, bytes);
        }
        public enum InvoiceType { INVOICE, AGREEMENTINVOICE, INTRESTINVOICE, SUMMARYINVOICE, CASHINVOICE }
        public enum DiscountType { AMOUNT, PERCENT }
    }

    public class InvoiceAccrualConnector : EntityConnector<InvoiceAccrual, InvoiceAccruals, Sort.By.None>
    {
        public InvoiceAccrualConnector() : base("invoiceaccruals", e => e.InvoiceNumber?.ToString()) { }
        public enum Period { Monthly, Bimonthly, Quarterly, SemiAnnually, Annually }
    }

    public class InvoicePaymentConnector : EntityConnector<InvoicePayment, InvoicePayments, Sort.By.None>
    {
        public InvoicePaymentConnector() : base("invoicepayments", e => e.Number) { }
    }

    public class PriceConnector : EntityConnector<Price, Prices, Sort.By.Price>
    {
        public PriceConnector() : base("prices", e => e.ArticleNumber) { }

        /// <summary>GET prices/{priceList}/{articleNumber}/{fromQuantity}.</summary>
        public Price Get(string priceList, string articleNumber, string fromQuantity) => Read<Price>(Send(HttpMethod.Get, Resource + "/" + E(priceList) + "/" + E(articleNumber) + "/" + E(fromQuantity)), "Price");
    }

    public class PriceListConnector : EntityConnector<PriceList, PriceLists, Sort.By.None>
    {
        public PriceListConnector() : base("pricelists", e => e.Code) { }
    }

    public class ProjectConnector : EntityConnector<Project, Projects, Sort.By.None>
    {
        public ProjectConnector() : base("projects", e => e.ProjectNumber) { }
        public enum Status { NOTSTARTED, ONGOING, COMPLETED, NotActive = COMPLETED }
    }

    public class SupplierConnector : EntityConnector<Supplier, Suppliers, Sort.By.Supplier>
    {
        public SupplierConnector() : base("suppliers", e => e.SupplierNumber) { }
    }

    public class SupplierInvoiceConnector : EntityConnector<SupplierInvoice, SupplierInvoices, Sort.By.None>
    {
        public SupplierInvoiceConnector() : base("supplierinvoices", e => e.GivenNumber) { }

        public SupplierInvoice Cancel(string givenNumber) => Action(givenNumber, "cancel");
        public SupplierInvoice Bookkeep(string givenNumber) => Action(givenNumber, "bookkeep");
    }

    public class SupplierInvoiceAccrualConnector : EntityConnector<SupplierInvoiceAccrual, SupplierInvoiceAccruals, Sort.By.None>
    {
        public SupplierInvoiceAccrualConnector() : base("supplierinvoiceaccruals", e => e.SupplierInvoiceNumber) { }
        public enum Period { NONE, MONTHLY, BIMONTHLY, QUARTERLY, SEMIANNUALLY, ANNUALLY }
    }

    public class SupplierInvoicePaymentConnector : EntityConnector<SupplierInvoicePayment, SupplierInvoicePayments, Sort.By.None>
    {
        public SupplierInvoicePaymentConnector() : base("supplierinvoicepayments", e => e.Number) { }
    }

    public class VoucherConnector : EntityConnector<Voucher, Vouchers, Sort.By.None>
    {
        public VoucherConnector() : base("vouchers", e => e.VoucherNumber) { }

        /// <summary>GET vouchers/{series}/{number}, in FinancialYearID when set.</summary>
        public Voucher Get(string series, string number) => Read<Voucher>(Send(HttpMethod.Get, Resource + "/" + E(series) + "/" + E(number), withParameters: true), "Voucher");
    }

    public class LockedPeriodConnector : BaseConnector
    {
        public LockedPeriodConnector() : base("settings/lockedperiod") { }
        public LockedPeriod Get() => Read<LockedPeriod>(Send(HttpMethod.Get, Resource), "LockedPeriod");
    }

    public class InvoiceFileConnectionConnector : BaseConnector
    {
        public InvoiceFileConnectionConnector() : base("invoicefileconnections") { }
        public InvoiceFileConnection Create(InvoiceFileConnection connection) => Read<InvoiceFileConnection>(Send(HttpMethod.Post, Resource, new { InvoiceFileConnection = connection }), "InvoiceFileConnection");

        /// <summary>Creates each connection in turn and stops at the first error.</summary>
        public void Create(InvoiceFileConnection[] connections)
        {
            foreach (var connection in connections)
                if (Create(connection) == null && HasError) return;
        }
    }

    public class SupplierInvoiceFileConnectionConnector : BaseConnector
    {
        public SupplierInvoiceFileConnectionConnector() : base("supplierinvoicefileconnections") { }
        public SupplierInvoiceFileConnection Create(SupplierInvoiceFileConnection connection) => Read<SupplierInvoiceFileConnection>(Send(HttpMethod.Post, Resource, new { SupplierInvoiceFileConnection = connection }), "SupplierInvoiceFileConnection");
    }

    public class ArchiveConnector : BaseConnector
    {
        public ArchiveConnector() : base("archive") { }

        /// <summary>Fortnox root folders; callers also pass 4 for Archive.</summary>
        public enum RootFolder { Root, Inbox, Inbox_Vouchers, SupplierInvoices, Archive, Leverantörsfakturor = SupplierInvoices }

        private static readonly string[] Paths = { "", "inbox", "inbox_v", "inbox_s", "inbox_a" };

        /// <summary>GET archive?path={root folder}: the folder with its files.</summary>
        public Folder Find(RootFolder rootFolder = RootFolder.Root)
        {
            var path = Paths[(int)rootFolder];
            return Read<Folder>(Send(HttpMethod.Get, Resource + (path.Length > 0 ? "?path=" + path : "")), "Folder");
        }

        /// <summary>POST archive?folderid={id} with the file as multipart form data.</summary>
        public File UploadFile(string localPath, string folderId)
        {
            var form = new MultipartFormDataContent();
            var file = new ByteArrayContent(System.IO.File.ReadAllBytes(localPath));
            file.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            form.Add(file, "file", System.IO.Path.GetFileName(localPath));
            return Read<File>(Send(HttpMethod.Post, Resource + "?folderid=" + E(folderId), content: form), "File");
        }
    }
}
