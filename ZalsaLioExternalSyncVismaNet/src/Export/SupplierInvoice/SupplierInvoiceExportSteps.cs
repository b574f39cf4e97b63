/*
 * Performs the Visma.net calls that follow creating or updating a supplier invoice: reading it
 * back, correcting its VAT, storing the local-currency sum on the local invoice, building the PDF
 * attachment and releasing it. CheckVatAndStoreLocalSum chains the read, VAT and local-sum steps,
 * and the sender calls the other methods one by one. Async client calls are waited on
 * synchronously, except inside UpdateVatAmount, which CheckVatAndStoreLocalSum itself waits on.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class SupplierInvoiceExportSteps
    {
        private readonly ExportConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly ISupplierInvoiceService _supplierInvoiceService;
        private readonly Microsoft.Extensions.Logging.ILogger _logger;

        public SupplierInvoiceExportSteps(ExportConfig config, IVismaNetApiClient client, ISupplierInvoiceService supplierInvoiceService, Microsoft.Extensions.Logging.ILogger logger)
        {
            _config = config;
            _client = client;
            _supplierInvoiceService = supplierInvoiceService;
            _logger = logger;
        }

        public Task<ApiClient.Import.SupplierInvoice> GetSupplierInvoice(string vismaDocumentType, string supplierInvoiceNumber)
        {
            var endpoint = Endpoint.GetSupplierInvoice(_config.Url, vismaDocumentType, supplierInvoiceNumber);

            return _client.Get<ApiClient.Import.SupplierInvoice>(endpoint);
        }
        
        /// <summary>
        /// Reads the invoice once and uses that snapshot for both the VAT correction and the
        /// local-currency sum, so the sum is worked out from the data as it was before the VAT PUT.
        /// The VAT step runs only when the sync row has a VAT amount.
        /// </summary>
        public string CheckVatAndStoreLocalSum(IExternalSyncModelResult externalSync, string vismaDocumentType, string supplierInvoiceNumber, int sentLines)
        {
            var supplierInvoice = GetSupplierInvoice(vismaDocumentType, supplierInvoiceNumber).GetAwaiter().GetResult();
            var vatAmount = externalSync.GetVatAmount();

            if (vatAmount.HasValue)
            {
                UpdateVatAmount(supplierInvoice, supplierInvoiceNumber, vatAmount.Value).GetAwaiter().GetResult();
            }

            return StoreLocalSum(supplierInvoice, externalSync.WriteBackId.ToInt(0), sentLines);
        }

        /// <summary>
        /// Returns a note in every case. A null sum from LocalCurrencyRate logs a warning and
        /// stores nothing, and failures in the rate or the save are caught.
        /// </summary>
        public string StoreLocalSum(ApiClient.Import.SupplierInvoice invoice, int supplierInvoiceId, int sentLines)
        {
            string? note = null;

            try
            {
                var (localSum, source) = SupplierInvoiceLocalCurrency.LocalCurrencyRate(invoice, sentLines);

                if (localSum is null)
                {
                    _logger?.LogWarning("Visma.net export: no rate for supplierinvoice {SupplierInvoiceId} (currencyId: {CurrencyId}, exchangeRate: {ExchangeRate}, detailTotal: {DetailTotal}, detailTotalInCurrency: {DetailTotalInCurrency}). The local-currency sum is not set.", supplierInvoiceId, invoice?.currencyId, invoice?.ExchangeRate, invoice?.DetailTotal, invoice?.DetailTotalInCurrency);

                    return "Local-currency rate: none, the local-currency sum is not set";
                }

                _supplierInvoiceService.SetLocalSum(supplierInvoiceId, localSum.Value);

                note = "Local-currency rate: " + localSum.Value.ToString(CultureInfo.InvariantCulture)
                    + " (" + source + ", " + (invoice.currencyId ?? "") + ") given to setSupplierinvoiceLocalSum";

                _logger?.LogInformation("Visma.net export: rate {Rate} ({Source}, {CurrencyId}) given to setSupplierinvoiceLocalSum for supplierinvoice {SupplierInvoiceId}", localSum.Value, source, invoice.currencyId, supplierInvoiceId);

                return note;
            }
            catch (Exception ex)
            {
                // Logging has its own try so that a failing logger cannot escape the catch.
                try
                {
                    _logger?.LogError(ex, "Visma.net export: failed to set the local-currency sum on supplierinvoice {SupplierInvoiceId}", supplierInvoiceId);
                }
                catch
                {
                }

                // note is set only if LogInformation threw after the sum was saved, and in that
                // case the success note is still returned.
                return note ?? "Local-currency rate: error, the local-currency sum is not set (" + ex.Message + ")";
            }
        }

        /// <summary>
        /// Picks the first tax line with a positive rate whose taxId does not start with 16, 26,
        /// 06, 10 or 13; if there is none, nothing changes. When the sum over all tax lines differs
        /// from the expected VAT, the whole difference is taken off that one line. For example, a
        /// total of 250, an expected 249.50 and a chosen line of 200 give a difference of 0.50, so
        /// the line is sent as 199.50.
        /// </summary>
        public async Task UpdateVatAmount(ApiClient.Import.SupplierInvoice model, string supplierInvoiceNumber, decimal expectedVatAmount)
        {
            var taxDetailLine = model.TaxDetailLines?.FirstOrDefault(x => x.VatRate > 0 && !x.taxId.StartsWith("16") && !x.taxId.StartsWith("26") && !x.taxId.StartsWith("06") && !x.taxId.StartsWith("10") && !x.taxId.StartsWith("13"));

            if (taxDetailLine is null)
            {
                return;
            }

            var currentVatAmount = model.TaxDetailLines!.Sum(x => x.VatAmount);

            if (currentVatAmount != expectedVatAmount)
            {
                var difference = currentVatAmount - expectedVatAmount;
                var request = new SupplierInvoiceUpdateRequest
                {
                    taxDetailLines = new()
                    {
                        new()
                        {
                            taxId = new Value<string>(taxDetailLine.taxId),
                            vatAmount = new Value<decimal>(taxDetailLine.VatAmount - difference),
                        },
                    },
                };
                // The endpoint uses the document type reported on the fetched invoice.
                var endpoint = Endpoint.UpdateSupplierInvoice(_config.Url, model.DocumentType, supplierInvoiceNumber);

                await _client.Put(endpoint, request);
            }
        }

        /// <summary>
        /// A WriteBackId that is not a number gives the local id 0 for the blob lookup. The file is
        /// named after the Visma.net number, such as 1042.pdf.
        /// </summary>
        public VismaNetApiClient.Attachment CreateAttachment(IExternalSyncModelResult writebackId, int supplierInvoiceNumber, string documentType)
        {
            _ = int.TryParse(writebackId.WriteBackId, out var supplierInvoiceId);

            return new()
            {
                FileName = $"{supplierInvoiceNumber}.pdf",
                Identification = supplierInvoiceNumber.ToString(),
                Blob = _supplierInvoiceService.GetBlob(supplierInvoiceId),
                DocumentType = documentType,
            };
        }

        /// <summary>
        /// A false result from the release action throws VismaNetReleaseException with the local
        /// id, and nothing in these classes catches it.
        /// </summary>
        public void Release(string vismaDocumentType, string supplierInvoiceNumber, int supplierInvoiceId)
        {
            var endpoint = Endpoint.ReleaseSupplierInvoice(_config.Url, vismaDocumentType, supplierInvoiceNumber);
            var success = _client.PostAction(endpoint).GetAwaiter().GetResult();

            if (!success)
            {
                throw new VismaNetReleaseException(supplierInvoiceId);
            }
        }

        /// <summary>
        /// Returns the text after the first slash, or null when there is no slash. For example,
        /// "a/17" gives "17" and "a/b/17" gives "b/17", which Create then cannot parse as a number.
        /// </summary>
        public static string? GetSubstringAfterSlash(string input)
        {
            int lastSlashIndex = input.IndexOf('/');

            if (lastSlashIndex != -1)
            {
                return input.Substring(lastSlashIndex + 1);
            }
            else
            {
                return null;
            }
        }
    }
}
