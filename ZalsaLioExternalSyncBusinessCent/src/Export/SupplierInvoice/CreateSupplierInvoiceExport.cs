/*
 * Exports a new (non-update) supplier invoice to the purchaseInvoicesImport endpoint of the
 * company in Parameter1. When Parameter5 is "1", only invoices whose int_status is 3 are sent. Any
 * other invoice returns an EmptySupplierInvoice without calling the API. Otherwise the XML root is
 * mapped into a SupplierInvoiceRequest with one line per qualifying row and posted. The request
 * and the response come back in a CreatedSupplierInvoice. On failure, the error text is saved
 * against the supplier invoice, its status is set to ExportFailed, and the exception is rethrown,
 * wrapped.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
namespace ZalsaLio.ExternalSync.BusinessCentral.Export.SupplierInvoice;

public class CreateSupplierInvoiceExport : BaseExport
{
    private readonly ISupplierInvoiceService _supplierInvoiceService;

    public CreateSupplierInvoiceExport(ISupplierInvoiceService supplierInvoiceService)
    {
        _supplierInvoiceService = supplierInvoiceService;
    }

    protected override int ExternalSyncType { get { return (int)ExternalSyncTypes.BusinessCentral2; } }

    public override bool AppliesTo(IExternalSyncModelResult model)
    {
        return model.ObjectType == ExternalSyncObjectType.SupplierInvoice && !model.IsUpdate();
    }

    public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
    {
        // The id is read before the try so that the catch block can record the error against it.
        int supplierInvoiceId = externalSync.WriteBackId.ToInt();
        
        try
        {
            var client = new BusinessCentralApiClient(new AuthenticationConfiguration(externalSyncConfig));

            var endpoint = new Endpoint(externalSyncConfig.Parameter1, "purchaseInvoicesImport");
            var document = externalSync.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
            // Only the exact string "1" turns the status filter on; any other value, null
            // included, exports every invoice.
            bool filterOnStatus = externalSyncConfig.Parameter5 == "1";

            if (filterOnStatus)
            {
                var statusElement = document.Element("int_status");
                // A missing status element, or any value other than 3 (for example "2"), skips the
                // export.
                if (statusElement == null || statusElement.Value.ToNullableInt() != 3)
                {
                    return new EmptySupplierInvoice();
                }
            }

            var supplierInvoice = MapToSupplierInvoice(externalSync);
            var result = client.Post<SupplierInvoiceRequest, SupplierInvoiceResponse>(endpoint, supplierInvoice);

            return new CreatedSupplierInvoice(supplierInvoice, result.Result);
        }
        catch (Exception ex)
        {
            // The error message is saved first and then the status is set to ExportFailed, both
            // before rethrowing, so the failure is recorded even though the caller sees an
            // exception.
            var exceptionMessage = ex.ConcatenateMessages();
            _supplierInvoiceService.SetExportError(supplierInvoiceId, exceptionMessage);
            _supplierInvoiceService.UpdateStatus(new UpdateStatus(supplierInvoiceId, SupplierInvoiceStatus.ExportFailed));

            throw new Exception("CreateSupplierInvoiceExport failed.", ex);
        }
    }

    /// <summary>
    /// Numeric fields that are missing or cannot be parsed become 0. Missing text fields stay null.
    /// decimal.TryParse uses the invariant culture, so the data's decimal separator is a point.
    /// </summary>
    private static SupplierInvoiceRequest MapToSupplierInvoice(IExternalSyncModelResult model)
    {
        var document = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");

        // OcrNumber is filled from str_organisation_number, and SupplierInvoiceId repeats the
        // WriteBackId that the catch block uses.
        var supplierInvoice = new SupplierInvoiceRequest
        {
            InvoiceType = document.Element("str_type_of_invoice")?.Value,
            DocumentNumber = document.Element("str_documentno")?.Value,
            Status = int.TryParse(document.Element("int_status")?.Value, out var iStatus) ? iStatus : 0,
            SupplierNumber = document.Element("str_supplier_number")?.Value,
            CustomerNumber = document.Element("str_customer_number")?.Value,
            InvoiceNumber = document.Element("str_invoice_number")?.Value,
            InvoiceDate = document.Element("str_invoice_date")?.Value,
            DueDate = document.Element("str_due_date")?.Value,
            CurrencyCode = document.Element("str_currency_code")?.Value,
            ConstructionVat = int.TryParse(document.Element("int_constructionvat")?.Value, out var iConstructionVat) ? iConstructionVat : 0,
            Total = decimal.TryParse(document.Element("dec_total")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var dTotal) ? dTotal : 0m,
            VatAmount = decimal.TryParse(document.Element("dec_vat_amount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var dVatAmount) ? dVatAmount : 0m,
            CreditNumber = document.Element("str_credit_number")?.Value,
            DeliveryDate = document.Element("str_delivery_date")?.Value,
            Hash = document.Element("str_hash")?.Value,
            Attester = document.Element("str_attester")?.Value,
            SupplierInvoiceId = model.WriteBackId,
            OcrNumber = document.Element("str_organisation_number")?.Value,
            Lines = new List<SupplierInvoiceLine>()
        };

        // Rows are found at any depth. Only rows whose int_insertspcs is exactly "0" are skipped;
        // rows without that element are exported.
        foreach (var item in document.Descendants("row"))
        {
            if (item.Element("int_insertspcs")?.Value != "0")
            {
                // The parse results are discarded on purpose: a failed parse leaves the out value
                // at 0, so missing amounts and VAT are sent as 0.
                _ = decimal.TryParse(item.Element("dec_amount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal decAmount);
                // The VAT percentage is read as a decimal, so a value such as "12.5" is kept
                // rather than rejected.
                _ = decimal.TryParse(item.Element("int_vat")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal intVat);

                // DateTime.TryParse uses the current culture. A missing or unparseable accrual
                // start date produces a plain line with no accrual fields.
                if (!DateTime.TryParse(item.Element("time_accrual_start_date")?.Value, out _))
                {
                    // Amount is sent as an absolute value; for example, -125.50 becomes 125.50.
                    supplierInvoice.Lines.Add(new SupplierInvoiceLine
                    {
                        AccountNumber = item.Element("str_account_number")?.Value,
                        ProfitCentre = item.Element("str_profit_centre")?.Value,
                        Project = item.Element("str_project")?.Value,
                        Amount = Math.Abs(decAmount),
                        VatPercentage = intVat
                    });
                }
                else
                {
                    // An accrual line sends the start date as the original string, not as the
                    // parsed date. AccrualMonths becomes 0 when it is missing or not an integer.
                    supplierInvoice.Lines.Add(new SupplierInvoiceLine
                        {
                            AccountNumber = item.Element("str_account_number")?.Value,
                            ProfitCentre = item.Element("str_profit_centre")?.Value,
                            Project = item.Element("str_project")?.Value,
                            Amount = Math.Abs(decAmount),
                            VatPercentage = intVat,
                            AccrualStartDate = item.Element("time_accrual_start_date")?.Value,
                            AccrualMonths = int.TryParse(item.Element("int_accrual_months")?.Value, out var accrualMonths) ? accrualMonths : 0,
                            AccrualCounterAccount = item.Element("str_accrual_counter_account")?.Value,
                            AccrualCounterProject = item.Element("str_accrual_counter_project")?.Value,
                            AccrualCounterProfitCentre = item.Element("str_accrual_counter_profitcentre_code")?.Value
                        });
                }
            }
        }

        return supplierInvoice;
    }  
}
