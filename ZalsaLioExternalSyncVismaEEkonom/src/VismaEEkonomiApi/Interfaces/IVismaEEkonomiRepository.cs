/*
 * Declares what a repository must offer to read records such as accounts, articles, customers,
 * vouchers and invoices as import models, and to send customers, projects, suppliers, invoices and
 * attachments out as export models. Many reads take a nullable DateTime fetchFrom, so a caller
 * passes either a date or null. Lookups by id differ in key type: some take a string, others a
 * Guid. Every implementation must supply each member declared here.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces
{
public interface IVismaEEkonomiRepository
{
    IEnumerable<Account> GetAccounts(DateTime? fetchFrom);
    IEnumerable<Article> GetArticles(DateTime? fetchFrom);
    /// <summary>
    /// A parameterless overload of GetArticles, so overload resolution depends on whether the
    /// caller supplies a fetchFrom value.
    /// </summary>
    IEnumerable<Article> GetArticles();
    IEnumerable<Currency> GetCurrencies();
    IEnumerable<Customer> GetCustomers(DateTime? fetchFrom);
    /// <summary>
    /// Unlike CreateProject and CreateSupplier, which return void, this returns a CustomerExport
    /// for the caller to use.
    /// </summary>
    CustomerExport CreateCustomer(CustomerExport customer);
    IEnumerable<ProjectAndCustomer> GetProjects(DateTime? fetchFrom);
    void CreateProject(ProjectExport project);
    /// <summary>
    /// The target project is named by the separate projectId argument, not only by the export
    /// model.
    /// </summary>
    void UpdateProject(ProjectExport project, string projectId);
    IEnumerable<SupplierAndTermsofpayment> GetSuppliers(DateTime? fetchFrom);
    Supplier GetSupplier(string supplierNumber);
    void CreateSupplier(SupplierExport supplier);
    IEnumerable<Termsofpayment> GetTermsOfPayments();
    /// <summary>
    /// An overload of GetTermsOfPayments that takes an int days argument; the one above takes none.
    /// </summary>
    IEnumerable<Termsofpayment> GetTermsOfPayments(int days);
    SupplierInvoiceExportResult CreateSupplierInvoice(SupplierInvoiceExport supplierInvoice);
    CustomerInvoiceDraftExportResult CreateCustomerInvoice(CustomerInvoiceDraftExport customerInvoice);
    IEnumerable<Voucher> GetVouchers(DateTime? fetchFrom);
    /// <summary>
    /// Takes a Guid, while GetProjectsWithId and GetSupplierInvoicesWithId take string ids, so a
    /// caller must hold the matching id type.
    /// </summary>
    Voucher GetVoucherWithId(Guid voucherId);
    IEnumerable<Voucher> GetBankTransactionVouchers(DateTime? fetchFrom);
    IEnumerable<ProfitCentre> GetProfitCentres(DateTime? fetchFrom);
    Project GetProjectsWithId(string projectId);
    SupplierInvoice GetSupplierInvoicesWithId(string invoiceId);
    SupplierInvoice GetSupplierInvoiceWithIdOrDefault(Guid invoiceId);
    IEnumerable<SupplierInvoice> GetSupplierInvoices(DateTime? fetchFrom);
    IEnumerable<CustomerInvoice> GetInvoices(DateTime? fetchFrom);
    InvoiceUrl GetInvoicePdf(string invoiceId);
    IEnumerable<PriceListPro> GetPriceLists();
    IEnumerable<PricePro> GetPrices();
    IEnumerable<Voucher> GetSupplierInvoicePayment(DateTime? fetchFrom);
    CustomerInvoice GetInvoiceWithId(string invoiceId);
    CustomerInvoice GetInvoiceWithIdOrDefault(Guid invoiceId);
    /// <summary>
    /// Looks up by a draft Guid rather than by an invoice id.
    /// </summary>
    CustomerInvoice GetInvoiceCreatedFromDraftId(Guid draftId);
    string GetProfitCentreItemShortNameWithId(string costCenterId);
    string GetVoucherDocumentNumber(Voucher voucher);
    AttachmentExportResult CreateAttachment(AttachmentUploadExport attachment);
    CustomerInvoiceDraftAttachmentExportResult CreateCustomerInvoiceDraftAttachment(CustomerInvoiceDraftAttachmentExport attachment);
    ArticleAccountCoding GetArticleAccountCoding(string articleCodingId);

}
}
