/*
 * Converts a Beijer order response, which is an XML document rather than EDIFACT, into the shared
 * Edi model. TryParse loads the text as XML, reads the order fields from the first OrdrspHeader
 * and maps each OrdrspLine through CreateEdiLines. It returns false when the XML does not load,
 * when there is no header or when there are no lines. Otherwise, missing elements just leave
 * fields null, and missing numbers become zero with a logged warning.
 */
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.Globalization;
using System.Xml;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Beijer.EdiNote;

using Edi = ZalsaLio.ExternalSync.Edi.Shared.EdiNote.Edi;

public class BeijerEdiParser : IEdiParser
{
    private readonly ILogger _logger;

    public BeijerEdiParser(ILogger logger)
    {
        _logger = logger;
    }
    public bool TryParse(string input, out Edi edi)
    {
        edi = null;

        // Removing line breaks also joins any text content that spanned several lines, since
        // nothing is put in their place.
        input = input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty);

        if (!TryParseInputToXml(input, out XmlDocument doc))
        {
            return false;
        }
            

        // The XmlNodeList indexer returns null rather than throwing when there is no OrdrspHeader,
        // and the check below relies on that.
        var header = doc.GetElementsByTagName("OrdrspHeader")[0];
        var lines = doc.GetElementsByTagName("OrdrspLine").Cast<XmlNode>();
        if (header == null || lines.ToList().Count() < 1)
        {
            return false;
        }

        // An absent or malformed DocumentDate leaves orderDate at DateTime.MinValue instead of
        // failing the parse.
        DateTime.TryParseExact(header["DocumentDate"]?.InnerText, "yyyyMMdd", CultureInfo.CurrentCulture, DateTimeStyles.None, out var orderDate);

        //ReferenceToDocument.OrderNumber exists in order response from Beijer Systems (edi v4) but not in Beijer manual web order (edi v1)
        //In the latter case we can instead get ProjectNumber which is the order number from Melroro
        string referenceToOfferor = header["ReferenceToDocument"]?["OrderNumber"]?.InnerText;
        if (string.IsNullOrEmpty(referenceToOfferor))
        {
            referenceToOfferor = header["ReferenceToDocument"]?["ProjectNumber"]?.InnerText;
        }

        edi = new Edi
        {
            SupplierName = header["SupplierNeB"]?["AddressNeB"]?["PartyName"]?.InnerText,
            CustomerNumber = header["BuyerNeB"]?["AddressNeB"]?["PartyIdentifier"]?.InnerText,
            Date = orderDate,
            Reference = header["SupplierNeB"]?["SuppliersContact"]?["Name"]?.InnerText,
            OrderMarking = referenceToOfferor,
            OrderNumber = header["OrderResponseNumber"]?.InnerText,
            Lines = lines.Select(line => CreateEdiLines(line))
        };

        return true;
    }

    private EdiLine CreateEdiLines(XmlNode line)
    {
        const decimal DEFAULT_VALUE = 0.0m;

        // Both the PriceNeB and PriceNeb spellings are accepted, and PriceNeB is used when both
        // are present. Without a PriceAmount element the price is 0.
        var price = (line["PriceNeB"] ?? line["PriceNeb"])?["PriceAmount"] != null ?
            (line["PriceNeB"] ?? line["PriceNeb"])?["PriceAmount"]?.InnerText.ParseCultureIndependentDecimal() :
            DEFAULT_VALUE;

        var ediLine = new EdiLine
        {
            ArticleNo = line["ArticleIdentifiers"]?["SuppliersArticleNumber"]?.InnerText,
            Name = line["ArticleIdentifiers"]?["ArticleDescription"]?.InnerText,
            PriceBuy = Math.Abs((decimal)price),
            Quantity = line["Quantities"]?["OrderedQuantityNeB"]?["OrderedQuantity"]?.InnerText.ParseCultureIndependentDecimal() ?? DEFAULT_VALUE,
            Unit = line["Quantities"]?["OrderedQuantityNeB"]?["MeasureUnitNeBType"]?.InnerText
        };

        var articleNumber = ediLine.ArticleNo;
        var quantity = ediLine.Quantity;
        if (price == DEFAULT_VALUE || quantity == DEFAULT_VALUE)
        {
            _logger.LogWarning(
                "Parsed value for Beijer is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                articleNumber, quantity, price);
        }

        return ediLine;
    }

    private bool TryParseInputToXml(string xml, out XmlDocument doc)
    {
        doc = new XmlDocument();
        // With no resolver set, LoadXml does not fetch external DTDs or entities that the input
        // refers to.
        doc.XmlResolver = null;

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
