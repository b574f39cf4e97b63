/*
 * Reads and writes accounting records such as accounts, customers, projects, suppliers, invoices,
 * vouchers, prices and attachments through a REST API under /v2 paths, with each public method
 * delegating to a few private helpers. Every request first asks the token manager for an access
 * token, passing the base64 client credentials, and sends it as a Bearer header. List reads go
 * through Get, which pages lazily through results 50 at a time and appends an OData filter built
 * from the caller's conditions, so no request is sent until the result is enumerated. Some reads
 * join related lists in memory, such as projects with customers and suppliers with terms of
 * payment. Writes post or put model objects and either return the parsed response or discard it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using Account = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Account;
using Customer = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Customer;
using Project = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Project;
using ProjectAndCustomer = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.ProjectAndCustomer;
using Supplier = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Supplier;
using SupplierAndTermsofpayment = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.SupplierAndTermsofpayment;
using SupplierInvoice = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.SupplierInvoice;
using Termsofpayment = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Termsofpayment;
using Voucher = ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import.Voucher;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi
{
	public class VismaEEkonomiRepository : RestApiCaller, IVismaEEkonomiRepository
	{


		/// <summary>
		/// Supplies the Bearer token that every request helper fetches right before it sends a
		/// call.
		/// </summary>
		private readonly ITokenManager _tokenManager;
		private readonly string _clientAuthBase64;

		public VismaEEkonomiRepository(string baseUrl, ITokenManager tokenManager, string clientId, string clientSecret) : base(baseUrl)
		{
			_tokenManager = tokenManager;
			// Client id and secret are joined with a colon, UTF-8 encoded and base64 encoded once
			// here. The result is passed to the token manager on every request.
			_clientAuthBase64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(clientId + ":" + clientSecret));

		}

		public IEnumerable<Account> GetAccounts(DateTime? fetchFrom)
		{
			string url = "/v2/accounts";
			// fetchFrom is converted to UTC before it goes into the filter, so a local-time value
			// is compared correctly against the UTC ModifiedUtc field.
			return Get(url, new ODataFilter<Account>(
				DateGreaterThan<Account>.Value(a => a.ModifiedUtc, fetchFrom?.ToUniversalTime())
			));
		}

		public IEnumerable<Article> GetArticles(DateTime? fetchFrom)
		{
			string url = "/v2/articles";
			return Get(url, new ODataFilter<Article>(
				DateGreaterThan<Article>.Value(a => a.ChangedUtc, fetchFrom?.ToUniversalTime())
			));
		}

		/// <summary>
		/// With no filter, every page of articles is read.
		/// </summary>
		public IEnumerable<Article> GetArticles()
		{
			string url = "/v2/articles";
			return Get<Article>(url);
		}


		public IEnumerable<Currency> GetCurrencies()
		{
			return Get<Currency>("/v2/currencies");
		}

		public IEnumerable<Customer> GetCustomers(DateTime? fetchFrom)
		{
			string url = "/v2/customers";
			return Get<Customer>(url, new ODataFilter<Customer>(
				DateGreaterThan<Customer>.Value(a => a.ChangedUtc, fetchFrom?.ToUniversalTime())
			));
		}

		public CustomerExport CreateCustomer(CustomerExport customer)
		{
			return Post<CustomerExport, CustomerExport>("/v2/customers", customer);
		}

		public IEnumerable<ProjectAndCustomer> GetProjects(DateTime? fetchFrom)
		{
			// Customers are read without a date filter, so a changed project can still be linked
			// to a customer that has not changed since fetchFrom.
			var customers = GetCustomers(null);
			string url = "/v2/projects";
			return Get<Project>(url, new ODataFilter<Project>(
					DateGreaterThan<Project>.Value(a => a.ModifiedUtc, fetchFrom?.ToUniversalTime())
				))
				.GroupJoin(customers, p => p.CustomerId, c => c.Id, (p, cp) => new { p, cp })
				.SelectMany(c => c.cp.DefaultIfEmpty(), (p, cp) => new ProjectAndCustomer(p.p, cp));
		}

		public void CreateProject(ProjectExport project)
		{
			Post("/v2/projects", project);
		}

		public void UpdateProject(ProjectExport project, string projectId)
		{
			Put("/v2/projects/" + projectId, project);
		}

		public IEnumerable<SupplierAndTermsofpayment> GetSuppliers(DateTime? fetchFrom)
		{
			// ToList reads the terms of payment once per enumeration instead of once per supplier.
			// Because the method is an iterator, nothing runs until the caller enumerates it.
			var termsOfPayments = GetTermsOfPayments().ToList();
			string url = "/v2/suppliers";
			var suppliers = Get<Supplier>(url, new ODataFilter<Supplier>(
				DateGreaterThan<Supplier>.Value(s => s.ModifiedUtc, fetchFrom?.ToUniversalTime())
			));
			foreach (var supplier in suppliers)
			{
				// A supplier whose TermsOfPaymentId matches no term is still returned, paired with
				// null terms.
				var terms = termsOfPayments.FirstOrDefault(t => t.Id == supplier.TermsOfPaymentId);
				yield return new SupplierAndTermsofpayment(supplier, terms);
			}
		}

		public Supplier GetSupplier(string supplierNumber)
		{
			string url = "/v2/suppliers";
			var suppliers =  Get<Supplier>(url,
					new ODataFilter<Supplier>(Equals<Supplier>.Value(s => s.SupplierNumber, supplierNumber)))
				.ToList();
			// The server filter is checked again with ordinal string equality. Zero matches or two
			// or more, for example two rows with the same number, raise the exception, and the
			// message includes the full returned list as JSON.
			if (suppliers.Count(x=>x.SupplierNumber == supplierNumber) != 1)
				throw new InvalidOperationException($"The call to '{url}' did not return exactly one supplier for supplierNumber '{supplierNumber}'. Visma returned: {JsonConvert.SerializeObject(suppliers)}");
			
			return suppliers.Single(x=>x.SupplierNumber == supplierNumber);
		}

		public void CreateSupplier(SupplierExport supplier)
		{
			Post("/v2/suppliers", supplier);
		}

		public IEnumerable<Termsofpayment> GetTermsOfPayments()
		{
			return Get<Termsofpayment>("/v2/termsofpayments");
		}

		public IEnumerable<Termsofpayment> GetTermsOfPayments(int days)
		{
			// Only terms whose NumberOfDays equals days are returned, and this can be none or
			// several.
			return Get<Termsofpayment>("/v2/termsofpayments",
				new ODataFilter<Termsofpayment>(
					Equals<Termsofpayment>.Value(t => t.NumberOfDays, days)
				)
			);
		}

		public SupplierInvoiceExportResult CreateSupplierInvoice(SupplierInvoiceExport supplierInvoice)
		{
			return Post<SupplierInvoiceExport, SupplierInvoiceExportResult>("/v2/supplierinvoices", supplierInvoice);
		}

		public CustomerInvoiceDraftExportResult CreateCustomerInvoice(CustomerInvoiceDraftExport customerInvoice)
		{
			return Post<CustomerInvoiceDraftExport, CustomerInvoiceDraftExportResult>("/v2/customerinvoicedrafts",
				customerInvoice);
		}

		public IEnumerable<Voucher> GetVouchers(DateTime? fetchFrom)
		{
			string url = "/v2/vouchers";
			return Get(url, new ODataFilter<Voucher>(
				DateGreaterThan<Voucher>.Value(v => v.ModifiedUtc, fetchFrom?.ToUniversalTime())));
		}

		public IEnumerable<Voucher> GetBankTransactionVouchers(DateTime? fetchFrom)
		{
			string url = "/v2/vouchers";
			// The date filter and the voucher-type filter are combined with And. ToString("d")
			// sends each enum's numeric value as a string, which is how VoucherType is compared.
			return Get(url, new ODataFilter<Voucher>(
				DateGreaterThan<Voucher>.Value(v => v.ModifiedUtc, fetchFrom?.ToUniversalTime()))
					.And(ContainsAny<Voucher>.Value(v => v.VoucherType,
						new[]
						{
							VismaVoucherTypes.BankTransactionDeposit.ToString("d"),
							VismaVoucherTypes.BankTransactionWithdrawal.ToString("d")
						})
				));
		}
		public Voucher GetVoucherWithId(Guid voucherId)
		{
			var responses = Get<Voucher>("/v2/vouchers", new ODataFilter<Voucher>(
				Equals<Voucher>.Value(v => v.Id, voucherId)));
			// SingleOrDefault returns null when no voucher matches and throws when more than one
			// does.
			return responses.SingleOrDefault();
		}

		public IEnumerable<ProfitCentre> GetProfitCentres(DateTime? fetchFrom)
		{
			return Get<ProfitCentre>("/v2/costcenters");
		}

		public Project GetProjectsWithId(string projectId)
		{
			// GetById appends the id as a path segment, giving /v2/projects/{projectId}.
			return GetById<Project>("/v2/projects", projectId);
		}
		public SupplierInvoice GetSupplierInvoicesWithId(string invoiceId)
		{
			return GetById<SupplierInvoice>("/v2/supplierinvoices", invoiceId);
		}

		public SupplierInvoice GetSupplierInvoiceWithIdOrDefault(Guid invoiceId)
		{
			var result = Get<SupplierInvoice>("/v2/supplierinvoices", new ODataFilter<SupplierInvoice>(
						  Equals<SupplierInvoice>.Value(c => c.Id, invoiceId)));

			return result.SingleOrDefault();
		}

		public IEnumerable<SupplierInvoice> GetSupplierInvoices(DateTime? fetchFrom)
		{
			string url = "/v2/supplierinvoices";
			return Get(url, new ODataFilter<SupplierInvoice>(
				DateGreaterThan<SupplierInvoice>.Value(sp => sp.ModifiedUtc, fetchFrom?.ToUniversalTime())
			));
		}

		public IEnumerable<CustomerInvoice> GetInvoices(DateTime? fetchFrom)
		{
			var url = "/v2/customerinvoices";
			return Get(url, new ODataFilter<CustomerInvoice>(
				DateGreaterThan<CustomerInvoice>.Value(i => i.ModifiedUtc, fetchFrom?.ToUniversalTime())
			));
		}

		public InvoiceUrl GetInvoicePdf(string invoiceId)
		{
			// Requests /v2/customerinvoices/{invoiceId}/pdf. An empty or whitespace id drops both
			// the id and the pdf suffix.
			return GetByParentId<InvoiceUrl>("/v2/customerinvoices", invoiceId, "pdf");
		}

		public CustomerInvoice GetInvoiceWithId(string invoiceId)
		{
			return GetById<CustomerInvoice>("/v2/customerinvoices", invoiceId);
		}

		public CustomerInvoice GetInvoiceWithIdOrDefault(Guid invoiceId)
		{
			var result = Get<CustomerInvoice>("/v2/customerinvoices", new ODataFilter<CustomerInvoice>(
						  Equals<CustomerInvoice>.Value(c => c.Id, invoiceId)));

			return result.SingleOrDefault();
		}

		public CustomerInvoice GetInvoiceCreatedFromDraftId(Guid draftId)
		{
			var result = Get<CustomerInvoice>("/v2/customerinvoices", new ODataFilter<CustomerInvoice>(
						  Equals<CustomerInvoice>.Value(i => i.CreatedFromDraftId, draftId)));

			// Null when no invoice came from the draft yet; more than one match throws.
			return result.SingleOrDefault();
		}

		public string GetProfitCentreItemShortNameWithId(string costCenterId)
		{
			// A null id returns null without sending any request.
			return costCenterId == null ? null : GetById<ProfitCentreItem>("/v2/costcenteritems", costCenterId).ShortName;
		}

		public IEnumerable<PriceListPro> GetPriceLists()
		{
			// Only price lists in SEK are returned.
			return Get<PriceListPro>("/v2/salespricelists", new ODataFilter<PriceListPro>(
				Equals<PriceListPro>.Value(x => x.CurrencyCode, "SEK")));
		}

		public IEnumerable<PricePro> GetPrices()
		{
			return Get<PricePro>("/v2/salespricelists/prices", new ODataFilter<PricePro>(
				Equals<PricePro>.Value(x => x.CurrencyCode, "SEK")));
		}

		public IEnumerable<Voucher> GetSupplierInvoicePayment(DateTime? fetchFrom)
		{
			// The date filter is joined with And to an exact match on voucher type code "11".
			return Get<Voucher>("/v2/vouchers", new ODataFilter<Voucher>(
				DateGreaterThan<Voucher>.Value(v => v.ModifiedUtc, fetchFrom?.ToUniversalTime()))
					.And(Equals<Voucher>.Value(x => x.VoucherType, "11")));
		}

		public string GetVoucherDocumentNumber(Voucher voucher)
		{
			// For "F" vouchers, SourceId is looked up as a customer invoice id. If that lookup
			// returns null, the ?. chain yields null and the method returns an empty string.
			if (voucher.VoucherTypeTranslated == "F")
			{
				return GetInvoiceWithId(voucher.SourceId)?.InvoiceNumber.ToString() ?? string.Empty;
			}
			if (voucher.VoucherTypeTranslated == "L")
			{
				// For "L" vouchers, the number comes from the shared helper, which uses the
				// voucher date and its number series.
				var number = Import.Common.HelperMethods.GetCorrectDocumentNo(voucher.VoucherDate,
					voucher.NumberAndNumberSeries);
				return number.ToString() ?? string.Empty;
			}
			// Any other voucher type has no document number.
			return string.Empty;
			
		}

		public AttachmentExportResult CreateAttachment(AttachmentUploadExport attachment)
		{
			return Post<AttachmentUploadExport, AttachmentExportResult>("/v2/attachments", attachment);
		}

		public CustomerInvoiceDraftAttachmentExportResult CreateCustomerInvoiceDraftAttachment(CustomerInvoiceDraftAttachmentExport attachment)
		{
			return Post<CustomerInvoiceDraftAttachmentExport, CustomerInvoiceDraftAttachmentExportResult>("/v2/salesdocumentattachments/customerinvoicedraft", attachment);
		}

		public ArticleAccountCoding GetArticleAccountCoding(string articleCodingId)
		{
			return GetById<ArticleAccountCoding>("/v2/articleaccountcodings", articleCodingId);
		}

		/// <summary>
		/// Lazy paged reader: each loop fetches a fresh token and one page, yields its rows, then
		/// stops once CurrentPage reaches TotalNumberOfPages. Enumerating the result twice sends
		/// all the requests again.
		/// </summary>
		private IEnumerable<TModel> Get<TModel>(string url, ODataFilter<TModel> filters = null)
		{
			VismaListResponse<TModel> response = null;
			string filterString = filters?.Build() ?? string.Empty;

			do
			{
				// On the first pass response is null, so page 1 is requested, and each later pass
				// asks for CurrentPage + 1. With TotalNumberOfPages = 3 the pages are 1, 2 and 3,
				// and after page 3 the check 3 < 3 ends the loop.
				var page = response?.Meta.CurrentPage > 0 ? response.Meta.CurrentPage + 1 : 1;
				var queryString = BuildQueryString(filterString, page);
				string token = _tokenManager.GetAccessToken(_clientAuthBase64);
				response = GetData<VismaListResponse<TModel>>(new GetRequest(url + queryString,
					new HeaderAuthorization("Bearer", token)));
				// Rows are yielded before the next page is requested, so a caller that stops
				// early, such as SingleOrDefault after a second row, avoids fetching later pages.
				foreach (TModel rowModel in response.Data) yield return rowModel;
			} while (response.Meta.CurrentPage < response.Meta.TotalNumberOfPages);
		}

		private TModel GetById<TModel>(string url, string id = "")
		{
			string token = _tokenManager.GetAccessToken(_clientAuthBase64);
			// A blank id falls back to the collection URL itself.
			var fullUrl = string.IsNullOrWhiteSpace(id) ? url : $"{url}/{id}";
			return GetData<TModel>(new GetRequest(fullUrl, new HeaderAuthorization("Bearer", token)));
		}

		private TModel GetByParentId<TModel>(string url, string id, string postfix)
		{
			string token = _tokenManager.GetAccessToken(_clientAuthBase64);
			var fullUrl = string.IsNullOrWhiteSpace(id) ? url : $"{url}/{id}/{postfix}";
			return GetData<TModel>(new GetRequest(fullUrl, new HeaderAuthorization("Bearer", token)));
		}


		/// <summary>
		/// Sends the model and parses the response body as TResponseModel.
		/// </summary>
		private TResponseModel Post<TModel, TResponseModel>(string url, TModel model)
		{
			string token = _tokenManager.GetAccessToken(_clientAuthBase64);
			return PostData<TResponseModel>(new PostObjectRequest(
				url,
				new HeaderAuthorization("Bearer", token),
				model
			));
		}

		private void Post<TModel>(string url, TModel model)
		{
			string token = _tokenManager.GetAccessToken(_clientAuthBase64);
			// The response is parsed as TModel and discarded, so callers get no result from the
			// server.
			PostData<TModel>(new PostObjectRequest(
				url,
				new HeaderAuthorization("Bearer", token),
				model
			));
		}

		private void Put<TModel>(string url, TModel model)
		{
			string token = _tokenManager.GetAccessToken(_clientAuthBase64);
			// Used for updates, with the target id already in the URL.
			PutData<TModel>(new PutObjectRequest(
				url,
				new HeaderAuthorization("Bearer", token),
				model
			));
		}

		/// <summary>
		/// Builds the query with the page number, a page size of 50 by default, and the optional
		/// filter string. For example, page 2 with no filter gives "?$page=2&amp;$pagesize=50".
		/// </summary>
		private string BuildQueryString(string filters, int page, int pageSize = 50)
		{
			var queryStrings = new[]
			{
				$"$page={page}",
				$"$pagesize={pageSize}",
				filters
			};

			// Blank entries are dropped, so an empty filter leaves no trailing "&".
			return "?" + string.Join("&", queryStrings.Where(s => !string.IsNullOrWhiteSpace(s)));
		}

	}
}
