/*
 * Reads article lines out of a UBL invoice or credit note in XML, as used by Peppol. Both ParseXml
 * overloads only load the document, from raw bytes or from a string, and hand it to
 * ParseXDocument. That method picks the document kind and then maps each line element to an entity
 * tied to the given supplier invoice. Text fields are cut to 255 characters, the unit code to 50,
 * and numbers go through Utils.ParseDecimal.
 */
using ZalsaLio.EntityFramework;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    public static class PeppolInvoiceXmlArticleLineParser
    {
        /// <summary>
        /// Element names are matched with these namespace URIs, so an Invoice or CreditNote element
        /// in another namespace is not recognised.
        /// </summary>
        private static readonly XNamespace INV = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2";
        private static readonly XNamespace CRN = "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2";
        private static readonly XNamespace CAC = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
        private static readonly XNamespace CBC = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";

        public static List<SupplierInvoice_ArticleLine> ParseXml(EntityFramework.SupplierInvoice supplierInvoice, byte[] bytes)
        {
            // Loading from a stream lets the XML reader take the encoding from the byte order mark
            // or declaration, while the string overload receives text that is already decoded.
            using var memoryStream = new MemoryStream(bytes);
            var document = XDocument.Load(memoryStream);
            return ParseXDocument(supplierInvoice, document);
        }

        public static List<SupplierInvoice_ArticleLine> ParseXml(EntityFramework.SupplierInvoice supplierInvoice, string xml)
        {
            var document = XDocument.Parse(xml);
            return ParseXDocument(supplierInvoice, document);
        }

        private static List<SupplierInvoice_ArticleLine> ParseXDocument(EntityFramework.SupplierInvoice supplierInvoice, XDocument document)
        {
            var list = new List<SupplierInvoice_ArticleLine>();

            // These defaults describe an invoice and are switched below when only a credit note is
            // found.
            var invLineElement = "InvoiceLine";
            var quantityElement = "InvoicedQuantity";
            var quantityMultiplier = 1m;

            // The first Invoice element anywhere in the document is taken, so an invoice wrapped
            // inside an envelope element is still found.
            var invoiceElement = document.Descendants(INV + "Invoice").FirstOrDefault();

            if(invoiceElement == null)
            {
                invoiceElement = document.Descendants(CRN + "CreditNote").FirstOrDefault()
                    ?? throw new ArgumentException($"Couldn't find <Invoice> or <CreditNote> element.");

                invLineElement = "CreditNoteLine";
                quantityElement = "CreditedQuantity";
                // Credit notes flip the sign of line amounts only. A CreditedQuantity of 2 with a
                // LineExtensionAmount of 100.00 gives Quantity 2 and AmountWithoutVat -100.00.
                quantityMultiplier = -1m;
            }

            // Only direct child line elements of that root are read, in document order, and that
            // order sets LineNo from 1 upward.
            var invLineElements = invoiceElement.Elements(CAC + invLineElement).ToList();

            foreach (var lineElement in invLineElements)
            {
                var supplierInvoiceArticleLine = new SupplierInvoice_ArticleLine()
                {
                    SupplierInvoiceId = supplierInvoice.id,
                    LineNo = list.Count + 1,
                    Created = DateTime.Now
                };

                list.Add(supplierInvoiceArticleLine);

                supplierInvoiceArticleLine.Identifier = lineElement.Element(CBC + "ID")?.Value.Truncate(255);
                supplierInvoiceArticleLine.Note = lineElement.Element(CBC + "Note")?.Value.Truncate(255);
                supplierInvoiceArticleLine.AccountingCost = lineElement.Element(CBC + "AccountingCost")?.Value.Truncate(255);
                supplierInvoiceArticleLine.OrderLineReference = lineElement.Element(CAC + "OrderLineReference")?.Element(CBC + "LineID")?.Value.Truncate(255);
                // A missing or unparseable amount stays null, since multiplying a null decimal by
                // the multiplier yields null.
                supplierInvoiceArticleLine.AmountWithoutVat = Utils.ParseDecimal(lineElement.Element(CBC + "LineExtensionAmount")?.Value) * quantityMultiplier;
                supplierInvoiceArticleLine.Quantity = Utils.ParseDecimal(lineElement.Element(CBC + quantityElement)?.Value);
                // The unit code comes from the unitCode attribute on the same quantity element,
                // and surrounding whitespace is trimmed before the cut to 50 characters.
                supplierInvoiceArticleLine.UnitCode = lineElement.Element(CBC + quantityElement)?.Attribute("unitCode")?.Value?.Trim().Truncate(50);

                var itemElement = lineElement.Element(CAC + "Item");
                supplierInvoiceArticleLine.ItemName = itemElement.Element(CBC + "Name")?.Value.Truncate(255);
                supplierInvoiceArticleLine.ItemDescription = itemElement.Element(CBC + "Description")?.Value.Truncate(255);
                supplierInvoiceArticleLine.BuyersItemIdentification = itemElement.Element(CAC + "BuyersItemIdentification")?.Element(CBC + "ID")?.Value.Truncate(255);
                supplierInvoiceArticleLine.SellersItemIdentification = itemElement.Element(CAC + "SellersItemIdentification")?.Element(CBC + "ID")?.Value.Truncate(255);
                supplierInvoiceArticleLine.StandardItemIdentification = itemElement.Element(CAC + "StandardItemIdentification")?.Element(CBC + "ID")?.Value.Truncate(255);
                supplierInvoiceArticleLine.VatPercentage = Utils.ParseDecimal(itemElement.Element(CAC+ "ClassifiedTaxCategory")?.Element(CBC+"Percent")?.Value);

                var priceElement = lineElement.Element(CAC + "Price");
                supplierInvoiceArticleLine.ItemPrice = Utils.ParseDecimal(priceElement?.Element(CBC+"PriceAmount")?.Value);
                // Without a parseable BaseQuantity, the base quantity defaults to 1.
                supplierInvoiceArticleLine.ItemBaseQuantity = Utils.ParseDecimal(priceElement?.Element(CBC + "BaseQuantity")?.Value) ?? 1m;
            }

            return list;
        }
    }
}
