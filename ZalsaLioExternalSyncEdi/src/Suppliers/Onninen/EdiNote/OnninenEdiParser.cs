/*
 * Turns an Onninen EDIFACT message into the shared Edi model. TryParse strips line breaks, opens
 * an EdiFactReader, reads header segments for customer, supplier, contacts, order marking, order
 * number and date, then maps order lines lazily through CreateEdiLines. It mirrors the Lindab
 * parser, but the segment qualifiers, the date format and how the reference is built differ.
 * Reader creation failure is its only false return.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Onninen.EdiNote
{
    public class OnninenEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;
        public OnninenEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // remove all line breaks, since Onninen do not follow the standard around this
            var ediFactString = input
                .Replace("\r\n", string.Empty)
                .Replace("\n", string.Empty)
                .Replace("\r", string.Empty);
            var inputSuccess = EdiFactReader.TryCreateReader(ediFactString, out var reader);
            if (!inputSuccess)
            {
                return false;
            }

            var orderHeader = reader.ReadOrderHeader();
            var orderLines = reader.ReadOrderLines();
            DateTime date;
            // This expects eight digits of year, month and day. Otherwise date stays
            // DateTime.MinValue and parsing still succeeds.
            DateTime.TryParseExact(
                orderHeader.FindTakeFirst("DTM+137")?.Segment(1)?.Value(0),
                "yyyyMMdd",
                System.Globalization.CultureInfo.CurrentCulture,
                System.Globalization.DateTimeStyles.None,
                out date
            );
            var references = new List<string>();
            // Collects every CTA+OC contact value for the reference. Contacts "A" and "B" give "A,
            // B", and no contacts give an empty string rather than null.
            orderHeader.FindAll("CTA+OC").ToList().ForEach(x => references.Add(x.Segment(1).Value(0)));

            // Lines is a lazy Select, so each enumeration re-runs CreateEdiLines and repeats its
            // warnings.
            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = orderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = orderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Reference = string.Join(", ", references.ToArray()),
                OrderMarking = orderHeader.Find("RFF+ON")?.Segment(1)?.Value(0),
                OrderNumber = orderHeader.Find("RFF+VN")?.Segment(1)?.Value(0),
                Date = date,
                Lines = orderLines.Select(x => CreateEdiLines(x))
            };
            return true;
        }
        
        /// <summary>
        /// Reads the article number from PIA+5, the name from IMD+F value 3, the price from
        /// PRI+AAA, and the quantity and unit from QTY+21. A missing price or quantity becomes 0.
        /// </summary>
        private EdiLine CreateEdiLines(EdiFactReader line)
        {
            var priceBuy = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? 0;
            var displayName = line.Find("IMD+F")?.Segment(3)?.Value(0).Trim();
            // Math.Abs stores a negative price as positive, so -12.50 becomes 12.50.
            var ediLine = new EdiLine()
            {
                ArticleNo = line.Find("PIA+5")?.Segment(0)?.Value(2),
                Name = displayName,
                PriceBuy = Math.Abs(priceBuy),
                Quantity = line.Find("QTY+21")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? 0,
                Unit = line.Find("QTY+21")?.Segment(2)?.Value(0),
            };
            var articleNo = ediLine.ArticleNo;
            var quantity = ediLine.Quantity;
            // The absolute price is zero exactly when the parsed price is, so this check matches
            // the other parsers. The log still shows the signed value.
            if (ediLine.PriceBuy == 0 || ediLine.Quantity == 0)
            {
                _logger.LogWarning("Parsed value for Onninen is 0 indicating the value was not able to parse to decimal, ArticleNO {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    articleNo, quantity, priceBuy);
            }
            return ediLine;
        }
    }
}
