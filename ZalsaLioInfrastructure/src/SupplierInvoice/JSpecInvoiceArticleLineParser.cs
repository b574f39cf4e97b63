/*
 * Turns a JSpec invoice payload into supplier invoice article lines. The input is a JSON header
 * whose JspecJson property holds a second JSON document. ParseInvoice unwraps the header through
 * ParseHeader and then deserializes that inner string into the invoice model. ParseLines walks the
 * invoice lines in order and maps each one to an entity tied to the given supplier invoice. Text
 * is cut to 255 characters and numbers are parsed through Utils.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;
using System;
using System.Collections.Generic;
using System.Text.Json;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    public class JSpecInvoiceArticleLineParser
    {
        /// <summary>
        /// Returns an empty list when the invoice has no lines. Otherwise it returns one entity per
        /// JSpec line, numbered from 1 in input order, because LineNo is taken from the list count
        /// before each Add.
        /// </summary>
        public static List<SupplierInvoice_ArticleLine> ParseLines(EntityFramework.SupplierInvoice supplierInvoice, string input)
        {
            JSpecInvoiceBase invoice = ParseInvoice(input);

            List<SupplierInvoice_ArticleLine> list = new List<SupplierInvoice_ArticleLine>();

            if (invoice.InvoiceLines == null || invoice.InvoiceLines.Length == 0) return list;

            foreach (JSpecInvoiceLine line in invoice.InvoiceLines)
            {
                SupplierInvoice_ArticleLine supplierInvoiceArticleLine = new SupplierInvoice_ArticleLine()
                {
                    SupplierInvoiceId = supplierInvoice.id,
                    LineNo = list.Count + 1,
                    Created = DateTime.Now
                };

                list.Add(supplierInvoiceArticleLine);

                supplierInvoiceArticleLine.Identifier = line.LineId.Truncate(255);
                supplierInvoiceArticleLine.Note = line.Note.Truncate(255);
                supplierInvoiceArticleLine.AccountingCost = line.AccountingCost.Truncate(255);
                // The document id wins over the code whenever it is non-null. An id of only
                // whitespace is still chosen, and Truncate then turns it into null.
                supplierInvoiceArticleLine.OrderLineReference = (line.AdditionalDocumentId ?? line.AdditionalDocumentCode).Truncate(255);
                supplierInvoiceArticleLine.AmountWithoutVat = Utils.ParseDecimal(line.LineAmount?.Value);
                supplierInvoiceArticleLine.Quantity = Utils.ParseDecimal(line.Quantity?.Value);
                supplierInvoiceArticleLine.ItemName = line.Item?.Name.Truncate(255);
                supplierInvoiceArticleLine.ItemDescription = line.Item?.Description.Truncate(255);
                supplierInvoiceArticleLine.BuyersItemIdentification = line.Item?.BuyersIdentification.Truncate(255);
                supplierInvoiceArticleLine.SellersItemIdentification = line.Item?.SellersIdentification.Truncate(255);
                supplierInvoiceArticleLine.StandardItemIdentification = line.Item?.StandardIdentification?.Value.Truncate(255);
                supplierInvoiceArticleLine.VatPercentage = Utils.ParseDecimal(line.Tax?.TaxRate);
                supplierInvoiceArticleLine.ItemPrice = Utils.ParseDecimal(line.UnitPrice?.PriceAmount?.Value);
                // A missing or unparseable base quantity falls back to 1 rather than staying null.
                supplierInvoiceArticleLine.ItemBaseQuantity = Utils.ParseDecimal(line.UnitPrice?.BaseQuantity) ?? 1m;
            }

            return list;
        }

        public static JSpecInvoiceBase ParseInvoice(string value)
        {
            JSpecHeader jspec = ParseHeader(value);
            if (string.IsNullOrEmpty(jspec.JspecJson))
            {
                throw new InvalidOperationException("JSpec header JspecJson is empty");
            }
            return JsonSerializer.Deserialize<JSpecInvoiceBase>(jspec.JspecJson);
        }

        /// <summary>
        /// A deserialization error and a JSON null literal are both caught by the same handler and
        /// surface as InvalidOperationException, with the caught exception kept as the inner
        /// exception.
        /// </summary>
        private static JSpecHeader ParseHeader(string value)
        {
            try
            {
                return JsonSerializer.Deserialize<JSpecHeader>(value) ?? throw new InvalidOperationException("Couldn't parse JSpec Header: null");
            }
            catch (Exception e)
            {
                throw new InvalidOperationException($"Couldn't parse JSpec Header: {e.Message}", e);
            }
        }
    }
}
