/*
 * Parses a line-break-free EDIFACT order note into an Edi object and tolerates alternative
 * segments. The date comes from DTM+137, or from DTM+2 when that is empty. The order marking comes
 * from RFF+AEP, or from RFF+CR. A line's quantity and unit come from QTY+21, or from QTY+113 when
 * the QTY+21 quantity is zero. Lines are built lazily, buy prices are made positive, and zero
 * price or quantity logs a warning.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System;
using System.Globalization;
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Dahl.EdiNote
{
    public class DahlEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;

        public DahlEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;

            // CR LF, LF and CR are all removed before the reader is created; a failed creation
            // returns false with edi null.
            if (!EdiFactReader.TryCreateReader(input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty), out var ediFactReader))
                return false;

            var currentOrderHeader = ediFactReader.ReadOrderHeader();
            var currentOrderLines = ediFactReader.ReadOrderLines();

            // DTM+137 is preferred; a missing or empty value falls back to DTM+2, and if both are
            // absent, date ends up default(DateTime).
            var deliveryDate = currentOrderHeader.Find("DTM+137")?.Segment(1)?.Value(0);
            if (string.IsNullOrEmpty(deliveryDate)) deliveryDate = currentOrderHeader.Find("DTM+2")?.Segment(1)?.Value(0);

            // The parse result is ignored, so a fallback date in a format other than eight plain
            // digits also leaves date at its default.
            DateTime.TryParseExact(deliveryDate, "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, out var date);

            // Order marking uses RFF+AEP first and RFF+CR when that is null or empty; the result
            // may still be null.
            var orderMarking = currentOrderHeader.Find("RFF+AEP")?.Segment(1)?.Value(0);
            if (string.IsNullOrEmpty(orderMarking)) orderMarking = currentOrderHeader.Find("RFF+CR")?.Segment(1)?.Value(0);

            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = currentOrderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = currentOrderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Reference = currentOrderHeader.Find("CTA+OC")?.Segment(1)?.Value(0),
                OrderMarking = orderMarking,
                OrderNumber = currentOrderHeader.Find("RFF+VN")?.Segment(1)?.Value(0),
                Date = date,
                Lines = currentOrderLines.Select(x => CreateEdiLines(x))
            };

            return true;
        }

        private EdiLine CreateEdiLines(EdiFactReader line)
        {
            var priceBuy = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero;
            // Zero here means QTY+21 was missing, unparsable or actually zero, and any of these
            // triggers the QTY+113 fallback below.
            var quantity = line.Find("QTY+21")?.Segment(1)?.Value(0).ParseCultureIndependentDecimal() ?? decimal.Zero;
            string unit;

            //1:101 column has multiple meaning and if there is not a quantity in 21 it might contain one in 113 instead.
            if (quantity == decimal.Zero)
            {
                // Both quantity and unit switch to QTY+113 together. For example, QTY+21 missing
                // with QTY+113 giving 5 yields quantity 5 and QTY+113's unit; if QTY+113 is
                // missing too, quantity stays 0 and unit is null.
                quantity = line.Find("QTY+113")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero;
                unit = line.Find("QTY+113")?.Segment(2)?.Value(0);
            }
            else
                unit = line.Find("QTY+21")?.Segment(2)?.Value(0);

            // Quantity and unit come from the locals chosen above, so they always come from the
            // same QTY segment.
            var result = new EdiLine
            {
                ArticleNo = line.Find("PIA+5")?.Segment(0)?.Value(2),
                Name = line.Find("IMD+F")?.Segment(3)?.Value(0),
                PriceBuy = Math.Abs(priceBuy), //Edi file might contain negative price here.
                Quantity = quantity,
                Unit = unit,
            };

            var artNo = result.ArticleNo;

            // Checked after the fallback, so a zero in QTY+21 rescued by QTY+113 does not warn.
            // The raw price is tested, so negative prices pass silently.
            if (priceBuy == decimal.Zero || quantity == decimal.Zero)
                _logger.LogWarning(
                    "Parsed value for Dahl is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    artNo, quantity, priceBuy);

            return result;
        }
    }
}
