/*
 * Parses an EDIFACT order note, with line breaks removed, into an Edi object. The order marking is
 * taken from RFF+AEP, falling back to RFF+ON. The reference comes from CTA+OC, the order number
 * from RFF+VN and the date from DTM+137. Each order line is lazily mapped to an EdiLine, with the
 * buy price made positive and a warning logged when price or quantity is zero.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.ExternalSync.Edi.Suppliers.Copiax.EdiNote;
using System;
using System.Globalization;
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Copiax.EdiNote
{
    public class CopiaxEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;

        public CopiaxEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // All CR LF, LF and CR characters are stripped so that segments broken across lines
            // reach the reader as one string.
            if (!EdiFactReader.TryCreateReader(input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty), out var ediFactReader))
                return false;

            var currentOrderHeader = ediFactReader.ReadOrderHeader();
            var currentOrderLines = ediFactReader.ReadOrderLines();

            // The bool result is dropped; a missing or malformed date leaves date at
            // default(DateTime).
            DateTime.TryParseExact(currentOrderHeader.Find("DTM+137")?.Segment(1)?.Value(0), "yyyyMMdd",
                CultureInfo.CurrentCulture, DateTimeStyles.None, out var date);

            // RFF+AEP wins when present and non-empty; an empty value counts as missing, so ""
            // falls through to RFF+ON, which may itself be null.
            var orderMarking = currentOrderHeader.Find("RFF+AEP")?.Segment(1)?.Value(0);
            if (string.IsNullOrEmpty(orderMarking)) orderMarking = currentOrderHeader.Find("RFF+ON")?.Segment(1)?.Value(0);

            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = currentOrderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = currentOrderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Reference = currentOrderHeader.Find ("CTA+OC")?.Segment(1)?.Value(0),
                OrderMarking = orderMarking,
                OrderNumber = currentOrderHeader.Find("RFF+VN")?.Segment(1)?.Value(0),
                Date = date,
                Lines = currentOrderLines.Select(x => CreateEdiLines(x))
            };

            return true;
        }

        private EdiLine CreateEdiLines(EdiFactReader line)
        {
            // Null-conditionals at every step mean a missing segment or empty value gives zero
            // instead of an exception here.
            var priceBuy = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero;
            var unitSegment = line.Find("QTY+21");

            var result = new EdiLine()
            {
                ArticleNo = line.Find("PIA+5")?.Segment(0)?.Value(2),
                Name = line.Find("IMD+F")?.Segment(3)?.Value(0),
                PriceBuy = Math.Abs(priceBuy), //Edi file might contain negative price here.
                Quantity = unitSegment?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero,
                Unit = unitSegment?.Segment(2)?.Value(0)
            };

            var artNo = result.ArticleNo;
            var quantity = result.Quantity;

            // A zero price or quantity logs, from any cause; the test uses the signed price, so -3
            // stores 3 without a warning.
            if (priceBuy == decimal.Zero || quantity == decimal.Zero)
                _logger.LogWarning(
                    "Parsed value for Copiax is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    artNo, quantity, priceBuy);

            return result;
        }
    }
}
