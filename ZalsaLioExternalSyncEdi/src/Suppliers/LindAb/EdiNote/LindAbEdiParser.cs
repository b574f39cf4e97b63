/*
 * Turns a Lindab EDIFACT message into the shared Edi model. TryParse strips line breaks, opens an
 * EdiFactReader, reads header segments for customer, supplier, references, order number and date,
 * and maps each order line through CreateEdiLines. It returns false only when the reader cannot be
 * created; a missing segment just leaves its field null, zero or the minimum date.
 */
using System;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.LindAb.EdiNote
{
    public class LindAbEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;
        public LindAbEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // remove all line breaks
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
            // The return value is ignored. If DTM+137 is missing or is not exactly twelve digits
            // of year, month, day, hour and minute, date stays DateTime.MinValue and the message
            // is still accepted.
            DateTime.TryParseExact(
                orderHeader.Find("DTM+137")?.Segment(1)?.Value(0),
                "yyyyMMddHHmm",
                System.Globalization.CultureInfo.CurrentCulture,
                System.Globalization.DateTimeStyles.None,
                out date
            );

            // Select is lazy, so CreateEdiLines runs, and logs its warnings, each time Lines is
            // enumerated, not here.
            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = orderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = orderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Reference = orderHeader.Find("RFF+CO")?.Segment(1).Value(0),
                OrderMarking = orderHeader.Find("RFF+CR")?.Segment(1)?.Value(0),
                OrderNumber = orderHeader.Find("RFF+VN")?.Segment(1)?.Value(0),
                Date = date,
                Lines = orderLines.Select(x => CreateEdiLines(x))
            };
            return true;
        }
       
        /// <summary>
        /// Builds one EdiLine: article number from PIA+1, name from IMD+F, price from PRI+AAA, and
        /// quantity and unit from QTY+113. A missing price or quantity becomes 0.
        /// </summary>
        private EdiLine CreateEdiLines(EdiFactReader line)
        {
            var priceBuy = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? 0;
            // A null part concatenates as empty. "Pipe" plus null gives "Pipe ", which Trim turns
            // into "Pipe". Two nulls give an empty name, not null.
            var displayName = line.Find("IMD+F")?.Segment(3)?.Value(0) + " " + line.Find("IMD+F")?.Segment(4)?.Value(0);
            displayName = displayName.Trim();
            // Math.Abs stores negative prices as positive, so -12.50 becomes 12.50, while the
            // warning below logs the signed value.
            var ediLine = new EdiLine()
            {
                ArticleNo = line.Find("PIA+1")?.Segment(0)?.Value(2),
                Name = displayName,
                PriceBuy = Math.Abs(priceBuy),
                Quantity = line.Find("QTY+113")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? 0,
                Unit = line.Find("QTY+113")?.Segment(2)?.Value(0),
            };

            var articleNo = ediLine.ArticleNo;
            var quantity = ediLine.Quantity;
            if (priceBuy == 0 || ediLine.Quantity == 0)
            {
                _logger.LogWarning("Parsed value for Lindab is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    articleNo, quantity, priceBuy);
            }
            return ediLine;
        }
    }
}
