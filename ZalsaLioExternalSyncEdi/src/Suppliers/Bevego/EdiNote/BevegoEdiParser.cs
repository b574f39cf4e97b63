/*
 * Converts a Bevego EDIFACT order message into the shared Edi model, following the same
 * reader-based flow as the Ahlsell parser with a few differences. The reference joins every CTA+PD
 * contact instead of reading one CTA+OC. The order marking comes only from RFF+ON, the article
 * number from the first PIA+5 segment, and a missing unit becomes an empty string instead of null.
 * TryParse returns false only when EdiFactReader cannot be created.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.Globalization;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Bevego.EdiNote;

using Edi = ZalsaLio.ExternalSync.Edi.Shared.EdiNote.Edi;

public class BevegoEdiParser : IEdiParser
{
    private readonly ILogger _logger;
    private readonly IEdiImportConfig _config;

    public BevegoEdiParser(ILogger logger, IEdiImportConfig config)
    {
        _logger = logger;
        _config = config;
    }

    public bool TryParse(string input, out Edi edi)
    {
        edi = null;

        input = input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty);

        if (!EdiFactReader.TryCreateReader(input, out var reader))
        {
            return false;
        }

        var header = reader.ReadOrderHeader();
        var lines = reader.ReadOrderLines();

        DateTime.TryParseExact(header.Find("DTM+137")?.Segment(1)?.Value(0), "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, out var orderDate);

        List<string> references = new List<string>();
        // Contacts are joined in header order with ", ", so PD contacts A and B give "A, B"; with
        // no CTA+PD segments the reference is an empty string.
        header.FindAll("CTA+PD").ToList().ForEach(x => { references.Add(x.Segment(1).Value(0)); });

        edi = new Edi
        {
            CustomerNumber = header.Find("NAD+BY")?.Segment(0)?.Value(2),
            SupplierName = header.Find("NAD+SU")?.Segment(2)?.Value(2),
            Reference = string.Join(", ", references.ToArray()),
            OrderMarking = header.Find("RFF+ON")?.Segment(1)?.Value(0),
            OrderNumber = header.Find("RFF+VN")?.Segment(1)?.Value(0),
            Date = orderDate,
            Lines = lines.Select(x => CreateEdiLines(x))
        };

        return true;
    }
    private EdiLine CreateEdiLines(EdiFactReader line)
    {
        const decimal DEFAULT_VALUE = 0.0m;

        var price = line.Find("PRI+AAA")?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal(DEFAULT_VALUE) ?? DEFAULT_VALUE;
        // The QTY+21 segment is looked up once and reused for both the quantity and the unit.
        var quantitySegment = line.Find("QTY+21");
        var quantity = quantitySegment?.Segment(1)?.Value(0)?.ParseCultureIndependentDecimal(DEFAULT_VALUE) ?? DEFAULT_VALUE;

        var ediLine = new EdiLine
        {
            ArticleNo = line.Find("PIA+5")?.Segment(0)?.Value(2),
            Name = line.Find("IMD+F")?.Segment(3)?.Value(0),
            PriceBuy = Math.Abs(price),
            Quantity = quantity,
            Unit = quantitySegment?.Segment(2)?.Value(0) ?? string.Empty
        };

        var articleNumber = ediLine.ArticleNo;
        // As in the other parsers, zero here means either a missing value or a real zero, and the
        // line is kept either way.
        if (price == DEFAULT_VALUE || quantity == DEFAULT_VALUE)
        {
            _logger.LogWarning(
                "Parsed value Bevego is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                articleNumber, quantity, price);
        }

        return ediLine;
    }
}
