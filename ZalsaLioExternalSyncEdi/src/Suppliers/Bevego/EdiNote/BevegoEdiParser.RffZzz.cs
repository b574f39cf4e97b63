/*
 * Turns the text of one EDIFACT order note into an Edi object. The header supplies the buyer
 * number, the supplier name, the contact reference, the RFF+ZZZ order number and the DTM+137 date.
 * Each order line becomes an EdiLine with article number, name, quantity, unit and absolute buy
 * price. Unlike the parsers that strip line breaks first, this one hands the input to
 * EdiFactReader unchanged.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System;
using System.Globalization;
using System.IO.Abstractions;
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Bevego.EdiNote
{
    public class BevegoEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;

        public BevegoEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // Returns false with edi null only when no reader can be created; after that it
            // returns true even if every field below ends up null or zero.
            if (!EdiFactReader.TryCreateReader(input, out var ediFactReader))
                return false;

            var currentOrderHeader = ediFactReader.ReadOrderHeader();
            var currentOrderLines = ediFactReader.ReadOrderLines();

            // The TryParseExact result is ignored: a missing date, or one written with separators
            // instead of eight plain digits, leaves date at default(DateTime).
            DateTime.TryParseExact(currentOrderHeader.Find("DTM+137")?.Segment(1)?.Value(0), "yyyyMMdd",
                CultureInfo.CurrentCulture, DateTimeStyles.None, out var date);

            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = currentOrderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = currentOrderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Lines = currentOrderLines.Select(x => CreateEdiLines(x)),
                Reference = currentOrderHeader.Find("CTA+PD")?.Segment(1)?.Value(0),
                OrderNumber = currentOrderHeader.Find("RFF+ZZZ")?.Segment(1)?.Value(0),
                Date = date
            };

            return true;
        }

        private EdiLine CreateEdiLines(EdiFactReader line)
        {
            // A missing PRI+AAA segment gives zero; the sign is kept in this local so that the
            // zero check below sees the raw parsed value.
            var priceBuy = line.Find("PRI+AAA")?.Segment(1)?.Value(0).ParseCultureIndependentDecimal() ?? decimal.Zero;
            var unitSegment = line.Find("QTY+21");

            var result = new EdiLine()
            {
                ArticleNo = line.Find("PIA+5")?.Segment(0)?.Value(2),
                Name = line.Find("IMD+F")?.Segment(3)?.Value(0),
                PriceBuy = Math.Abs(priceBuy), //Edi file might contain negative price here.
                Quantity = unitSegment?.Segment(1)?.Value(0).ParseCultureIndependentDecimal() ?? decimal.Zero,
                Unit = unitSegment?.Segment(2)?.Value(0)
            };

            var artNo = result.ArticleNo;
            var quantity = result.Quantity;

            // Warns on a zero price or quantity, whether it came from a missing segment, an
            // unparsable value or a real zero in the file. A price of -12.50 is stored as 12.50
            // and does not warn.
            if (priceBuy == decimal.Zero || quantity == decimal.Zero)
                _logger.LogWarning(
                    "Parsed value for Bevego is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    artNo, quantity, priceBuy);

            return result;
        }
    }
}
