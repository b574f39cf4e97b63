/*
 * Turns one Elektroskandia order XML message into an Edi note with its lines. Line breaks are
 * stripped and the text is loaded into an XmlDocument. The first Header element fills the note
 * fields, and each OrderRows element becomes one EdiLine. The method returns false with edi left
 * null when the XML fails to load or no Header or OrderRows element exists. The lines come from a
 * deferred Select, so CreateEdiLines and its warnings run only when Lines is enumerated.
 */
using System;
using System.Linq;
using System.Globalization;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;
using System.Xml;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elektroskandia.EdiNote
{
    public class ElektroskandiaEdiParser : IEdiParser
    {
        private readonly ILogger _logger;

        public ElektroskandiaEdiParser(ILogger logger) => _logger = logger;

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;

            // Every break is removed outright, not replaced with a space, so text split across
            // lines inside an element is joined directly.
            var trimmedInput = input
                .Replace("\r\n", string.Empty)
                .Replace("\n", string.Empty)
                .Replace("\r", string.Empty);

            if (!TryParseInputToXml(trimmedInput, out var xmlDoc)) return false;

            // The XmlNodeList indexer returns null when the list is empty, which the check below
            // relies on.
            var header = xmlDoc.GetElementsByTagName("Header")[0];
            var lines = xmlDoc.GetElementsByTagName("OrderRows").Cast<XmlNode>();

            if (header == null || lines.ToList().Count<XmlNode>() < 1)
                return false;

            // Dashes are removed so a dashed year-month-day value becomes eight digits for the
            // yyyyMMdd pattern. If the element is missing or does not parse, the result is ignored
            // and Date becomes DateTime.MinValue.
            DateTime.TryParseExact(
            header?["Order"]?["RegistrationDate"]?.InnerText.Replace("-", "").Trim(), "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, out DateTime registrationDateParsed);

            edi = new Shared.EdiNote.Edi
            {
                SupplierName = header?["Seller"]?["SellerID"]?.InnerText,
                CustomerNumber = header?["Buyer"]?["BuyerID"]?.InnerText,
                Date = registrationDateParsed,
                Reference = header?["Buyer"]?["Handler"]?.InnerText,
                OrderMarking = header?["Buyer"]?["Reference"]?.InnerText,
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
            // A missing Price element gives zero, and unparsable text also falls back to zero
            // through the fallback argument.
            var price = line["Price"]?.InnerText is string priceText
               ? EdiStringToDecimal.ParseCultureIndependentDecimal(priceText, decimal.Zero)
               : decimal.Zero;

            var ediLine = new EdiLine
            {
                ArticleNo = line["SellerArticleNumber"]?.InnerText,
                Name = line["SellerArticleDescription"]?.InnerText,
                PriceBuy = Math.Abs(price),
                Quantity = line["DeliveryPlan"]?["Quantity"]?.InnerText is string quantityText
                ? EdiStringToDecimal.ParseCultureIndependentDecimal(quantityText, decimal.Zero)
                : decimal.Zero,
                Unit = line["UnitCode"]?.InnerText
            };

            var artNo = ediLine.ArticleNo;
            var quantity = ediLine.Quantity;

            // A zero cannot be told apart from a failed parse, so it is only logged and the line
            // is still returned.
            if (price == decimal.Zero || quantity == decimal.Zero)
            {
                _logger.LogWarning("Parsed value for Elektroskandia is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}", artNo, quantity, price);
            }

            return ediLine;
        }

        /// <summary>
        /// Any load exception is swallowed and reported as false; doc is then a fresh empty
        /// document.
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
