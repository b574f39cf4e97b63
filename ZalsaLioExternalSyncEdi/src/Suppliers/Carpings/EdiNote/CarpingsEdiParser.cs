/*
 * Parses an EDIFACT order note into an Edi object after removing all line breaks from the input.
 * The header gives the buyer number, the supplier name, the contact reference, the RFF+VN order
 * number, the RFF+ON order marking and the DTM+137 date. Order lines are mapped lazily to EdiLine
 * objects, and a warning is logged when a line's price or quantity is zero.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using ZalsaLio.ExternalSync.Edi.Suppliers.Carpings.EdiNote;
using System;
using System.Globalization;
using System.IO.Abstractions;
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Carpings.EdiNote
{
    public class CarpingsEdiParser : IEdiParser
    {
        private readonly ILogger _logger;
        private readonly IEdiImportConfig _config;

        public CarpingsEdiParser(ILogger logger, IEdiImportConfig config)
        {
            _logger = logger;
            _config = config;
        }

        public bool TryParse(string input, out Shared.EdiNote.Edi edi)
        {
            edi = null;
            // CR LF pairs are removed first, then any lone LF or CR. This leaves one unbroken
            // string, so segment text split across lines is joined before EdiFactReader sees it.
            if (!EdiFactReader.TryCreateReader(input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty), out var ediFactReader))
                return false;

            var currentOrderHeader = ediFactReader.ReadOrderHeader();
            var currentOrderLines = ediFactReader.ReadOrderLines();

            // The parse result is not checked; a missing DTM+137 or one not in eight-digit
            // year-month-day form leaves date as default(DateTime).
            DateTime.TryParseExact(currentOrderHeader.Find("DTM+137")?.Segment(1)?.Value(0), "yyyyMMdd",
                CultureInfo.CurrentCulture, DateTimeStyles.None, out var date);

            edi = new Shared.EdiNote.Edi
            {
                CustomerNumber = currentOrderHeader.Find("NAD+BY")?.Segment(0)?.Value(2),
                SupplierName = currentOrderHeader.Find("NAD+SU")?.Segment(2)?.Value(2),
                Reference = currentOrderHeader.Find("CTA+PD")?.Segment(1)?.Value(0),
                OrderNumber = currentOrderHeader.Find("RFF+VN")?.Segment(1)?.Value(0),
                OrderMarking = currentOrderHeader.Find("RFF+ON")?.Segment(1)?.Value(0),
                Date = date,
                Lines = currentOrderLines.Select(orderLineReader => CreateEdiLines(orderLineReader))
            };

            return true;
        }

        private EdiLine CreateEdiLines(EdiFactReader orderLineReader)
        {
            // The null-conditional before the parse means a present segment with no value also
            // falls back to zero.
            var priceBuy = orderLineReader.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero;

            var result = new EdiLine
            {
                ArticleNo = orderLineReader.Find("PIA+5")?.Segment(0)?.Value(2),
                Name = orderLineReader.Find("IMD+F")?.Segment(3)?.Value(0),
                Quantity = orderLineReader.Find("QTY+21")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? decimal.Zero,
                Unit = orderLineReader.Find("QTY+21")?.Segment(2)?.Value(0),
                PriceBuy = Math.Abs(priceBuy), //Edi file might contain negative price here.
            };

            var artNo = result.ArticleNo;
            var quantity = result.Quantity;

            // The raw, signed price is tested, so a negative price passes the check while zero
            // from any cause logs. A true zero in the file logs as well.
            if (priceBuy == decimal.Zero || quantity == decimal.Zero)
                _logger.LogWarning(
                    "Parsed value for Carpings is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    artNo, quantity, priceBuy);

            return result;
        }
    }
}
