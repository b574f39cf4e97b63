/*
 * Converts an Ahlsell EDIFACT order message into the shared Edi model. TryParse flattens the text
 * and lets EdiFactReader split it into a header and line groups. It then fills the Edi fields from
 * qualified segments such as NAD+BY, RFF+VN and DTM+137. Each line group becomes an EdiLine
 * through CreateEdiLines, which turns missing numbers into zero and logs them. TryParse returns
 * false only when the reader cannot be created; missing segments just leave fields null.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.Globalization;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.EdiNote;

using Edi = ZalsaLio.ExternalSync.Edi.Shared.EdiNote.Edi;

public class AhlsellEdiParser : IEdiParser
{
    private readonly ILogger _logger;
    private readonly IEdiImportConfig _config;

    public AhlsellEdiParser(ILogger logger, IEdiImportConfig config)
    {
        _logger = logger;
        _config = config;
    }

    public bool TryParse(string input, out Edi edi)
    {
        edi = null;
        // All line breaks are removed first, so a message wrapped over several lines reaches the
        // reader as one string.
        input = input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty);

        if (!EdiFactReader.TryCreateReader(input, out var reader))
        {
            return false;
        }

        var header = reader.ReadOrderHeader();
        var lines = reader.ReadOrderLines();

        // A missing or malformed DTM+137 date does not fail the parse: TryParseExact then leaves
        // orderDate at DateTime.MinValue.
        DateTime.TryParseExact(header.Find("DTM+137")?.Segment(1)?.Value(0), "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, out var orderDate);

        // The order marking prefers RFF+CR and falls back to RFF+ON only when RFF+CR is absent or
        // empty.
        string orderMarking = header.Find("RFF+CR")?.Segment(1)?.Value(0);
        if (string.IsNullOrEmpty(orderMarking))
        {
            orderMarking = header.Find("RFF+ON")?.Segment(1)?.Value(0);
        }


        edi = new Edi
        {
            CustomerNumber = header.Find("NAD+BY")?.Segment(0)?.Value(2),
            SupplierName = header.Find("NAD+SU")?.Segment(2)?.Value(2),
            Reference = header.Find("CTA+OC")?.Segment(1)?.Value(0),
            OrderMarking = orderMarking,
            OrderNumber = header.Find("RFF+VN")?.Segment(1)?.Value(0),
            Date = orderDate,
            Lines = lines.Select(x => CreateEdiLines(x))
        };

        return true;
    }

    private EdiLine CreateEdiLines(EdiFactReader line)
    {
        const decimal DEFAULT_VALUE = 0.0m;

        var price = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? DEFAULT_VALUE;
        var articleName = line.Find("IMD+F")?.Segment(3)?.Value(0);

        var ediLine = new EdiLine
        {
            ArticleNo = line.FindBySegment("PIA+5", "SA")?.Segment(0)?.Value(2),            
            Name = articleName,
            PriceBuy = Math.Abs(price),
            Quantity = line.Find("QTY+21")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal() ?? DEFAULT_VALUE,
            Unit = line.Find("QTY+21")?.Segment(2)?.Value(0)
        };

        var articleNumber = ediLine.ArticleNo;
        var quantity = ediLine.Quantity;
        // Zero here covers both a missing segment and a genuine zero; the line is still returned
        // after the warning.
        if (price == DEFAULT_VALUE || quantity == DEFAULT_VALUE)
        {
            _logger.LogWarning(
                "Parsed value for Ahlsell is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                articleNumber, quantity, price);
        }
            
        return ediLine;
    }
}
