/*
 * Turns a Lundagrossisten order message, which is XML rather than EDIFACT, into the shared Edi
 * model. TryParse strips line breaks, loads the text into an XmlDocument, takes the first Huvud
 * element as header and every OrderRader element as a line, then maps the lines lazily through
 * CreateEdiLines. It returns false when the XML does not load, when Huvud is absent or when there
 * are no OrderRader elements.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System;
using System.Linq;
using System.Xml;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Lundagrossisten.EdiNote
{
    public class LundagrossistenEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        public LundagrossistenEdiParser(ILogger logger)
        {
            _logger = logger;
        }
        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // remove all line breaks
            var rmLineBreaks = input
                .Replace("\r\n", string.Empty)
                .Replace("\n", string.Empty)
                .Replace("\r", string.Empty);

            XmlDocument xmlDoc;
            // Line breaks inside element text are also gone, so a value split over two lines is
            // joined with no space.
            var inputToXmlSuccess = TryParseInputToXml(rmLineBreaks, out xmlDoc);

            if (!inputToXmlSuccess) return false;

            // The XmlNodeList indexer yields null when no Huvud element exists, which the null
            // check below relies on.
            var orderHeader = xmlDoc.GetElementsByTagName("Huvud")[0];
            var orderLines = xmlDoc.GetElementsByTagName("OrderRader").Cast<XmlNode>().ToList();


            if (!orderLines.Any() || orderHeader == null) return false;
            DateTime date;
            // Hyphens are removed first, so a dashed year-month-day value matches yyyyMMdd. A
            // missing or unmatched date leaves DateTime.MinValue without failing the parse.
            DateTime.TryParseExact(
                orderHeader["MeddelandeHuvud"]?["MeddelandeDatum"]?.InnerText.Replace("-", "").Trim(),
                "yyyyMMdd",
                System.Globalization.CultureInfo.CurrentCulture,
                System.Globalization.DateTimeStyles.None,
                out date
            );

            // Each value comes from the first child element with that name. A missing parent or
            // child element leaves the field null.
            edi = new Shared.EdiNote.Edi
            {
                SupplierName = orderHeader["MeddelandeHuvud"]?["SaljareID"]?.InnerText,
                CustomerNumber = orderHeader["Kopare"]?["Kundnummer"]?.InnerText,
                Date = date,
                Reference = orderHeader["Saljare"]?["SaljKontakt"]?.InnerText,
                OrderMarking = orderHeader["Orderinfo"]?["Marke"]?.InnerText,
                OrderNumber = orderHeader["Orderinfo"]?["SaljareOrderNummer"]?.InnerText,
                Lines = orderLines.Select(line => CreateEdiLines(line)),
            };
            return true;
        }

        /// <summary>
        /// A missing Pris or Antal element gives 0, and other missing elements give null fields. A
        /// negative price is stored as its absolute value.
        /// </summary>
        private EdiLine CreateEdiLines(XmlNode line)
        {
            var priceBuy = line["Pris"] == null ? 0 : line["Pris"].InnerText.ParseCultureIndependentDecimal();
            var quantity = line["Antal"] == null ? 0 : line["Antal"].InnerText.ParseCultureIndependentDecimal();
            var ediLine = new EdiLine()
            {
                ArticleNo = line["SaljareArtikelnr"]?.InnerText,
                Name = line["SaljareArtikelText"]?.InnerText,
                PriceBuy = Math.Abs(priceBuy),
                Quantity = quantity,
                Unit = line["Forpackning"]?.InnerText
            };
            var articleNo = ediLine.ArticleNo;
            if (priceBuy == 0 || quantity == 0)
            {
                _logger.LogWarning("Parsed value for Lundagrossisten is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    articleNo, quantity, priceBuy);
            }
            return ediLine;
        }

        /// <summary>
        /// Any exception from LoadXml turns into false, not only malformed XML. In that case doc is
        /// a fresh empty document, which TryParse ignores.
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
