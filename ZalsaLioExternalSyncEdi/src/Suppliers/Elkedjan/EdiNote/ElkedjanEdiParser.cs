/*
 * Turns one Elkedjan order XML message into an Edi note, deducting a per-line percentage discount
 * from each price. Line breaks are stripped and the XML is loaded. The first Header fills the
 * supplier name, customer number, message date and references, and each OrderRows element becomes
 * an EdiLine. The method returns false with edi null when loading fails or when Header or
 * OrderRows is missing. A missing supplier name or customer number becomes an empty string rather
 * than null, and the date stays nullable. Lines come from a deferred Select and are built only
 * when enumerated.
 */
using System;
using System.Linq;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;
using System.Xml;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.Core.Types.Extensions.String.ToDecimal;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.EdiNote
{
    public class ElkedjanEdiParser : IEdiParser
    {
        private readonly ILogger _logger;

        public ElkedjanEdiParser(ILogger logger) => _logger = logger;

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;

            var trimmedInput = input
                .Replace("\r\n", string.Empty)
                .Replace("\n", string.Empty)
                .Replace("\r", string.Empty);

            if (!TryParseInputToXml(trimmedInput, out var xmlDoc)) return false;

            var header = xmlDoc.GetElementsByTagName("Header")[0];
            var lines = xmlDoc.GetElementsByTagName("OrderRows").Cast<XmlNode>();

            // A message with a header but no order rows is rejected.
            if (header == null || lines.ToList().Count < 1)
                return false;

            edi = new Shared.EdiNote.Edi
            {
                SupplierName = header?["Seller"]?["Name"]?.InnerText ?? string.Empty,
                CustomerNumber = header?["Buyer"]?["BuyerID"]?.InnerText ?? string.Empty,
                Date = header?["Message"]?["MessageDate"]?.InnerText?.ToNullableDateTime(),
                Reference = header?["Buyer"]?["Reference"]?.InnerText,
                OrderMarking = header?["Order"]?["BuyerOrderNumber"]?.InnerText,
                OrderNumber = header?["Order"]?["SellerOrderNumber"]?.InnerText,
                Lines = lines.Select(line =>
                {
                    return CreateEdiLines(line);
                })
            };

            return true;
        }

        private EdiLine CreateEdiLines(XmlNode line)
        {
            // Discount1 is a percentage. With Price 200 and Discount1 25, discountAmount is
            // 200 * (25 / 100) = 50 and price is 150.
            var percentBase = 100;

            // Price is read once here and again below; both reads must use the same element for
            // the deduction to match.
            var discountAmount = 
                line["Price"]?.InnerText.ToDecimal()
                * (line["Discount1"]?.InnerText?.ToDecimal() / percentBase);

            // If Price or Discount1 is missing, the nullable arithmetic gives null and price falls
            // back to 0.
            var price =
                (line["Price"]?.InnerText.ToDecimal()
                - discountAmount) ?? decimal.Zero;

            var ediLine = new EdiLine
            {
                ArticleNo = line["SellerArticleNumber"]?.InnerText,
                Discount = line["Discount1"]?.InnerText?.ToDecimal(),
                Name = line["SellerArticleDescription"]?.InnerText,
                PriceBuy = Math.Abs(price),
                Quantity = line["DeliveryPlan"]?["Quantity"]?.InnerText.ToDecimal() ?? 0,
                Unit = line["UnitCode"]?.InnerText
            };

            var artNo = ediLine.ArticleNo;
            var quantity = ediLine.Quantity;

            // A row with Price 200 but no Discount1 gets a price of 0, so it is logged here and
            // returned with PriceBuy 0.
            if (price == decimal.Zero || quantity == decimal.Zero)
            {
                _logger.LogWarning("Parsed value for Elkedjan is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}", artNo, quantity, price);
            }

            return ediLine;
        }

        /// <summary>
        /// Any load exception is reported as false, leaving doc as an empty document.
        /// </summary>
        private bool TryParseInputToXml(string xml, out XmlDocument doc)
        {
            doc = new XmlDocument();

            try
            {
                doc.LoadXml(xml);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
