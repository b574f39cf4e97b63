/*
 * Parses order confirmation XML into an EdiNoteDto: the first BEKRAFTELSEHUVUD element supplies
 * the header values, and every BEKRAFTELSERAD element becomes a line. TryParse returns false
 * rather than throwing when the text is not valid XML or lacks a header or lines. Missing elements
 * give null strings or zero numbers, and a zero quantity or price is logged as a warning.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using System;
using System.Xml;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.Parser
{
    public class EdiParser : IZenvatraEdiParser
    {
        private readonly ILogger _logger;

        public EdiParser(ILogger logger)
        {
            _logger = logger;
        }

        public bool TryParse(string input, out EdiNoteDto edi)
        {
            edi = null;
            // Every line break is removed before loading, including any inside element text.
            var xml = input.Replace("\r\n", string.Empty).Replace("\n", string.Empty).Replace("\r", string.Empty);
            if (!TryParseInputToXml(xml, out var doc))
            {
                return false;
            }

            var head = doc.GetElementsByTagName("BEKRAFTELSEHUVUD")[0];
            var lines = doc.GetElementsByTagName("BEKRAFTELSERAD").Cast<XmlNode>().ToList();

            if (head == null || !lines.Any())
            {
                return false;
            }

            // A missing or unparseable date leaves DateTime.MinValue, which is stored as a
            // non-null Date.
            DateTime.TryParse(head["H_Bekraftelsedatum"]?.InnerText, out var orderDate);

            // Lines is a deferred Select, so CreateEdiLines and its warnings run each time Lines
            // is enumerated rather than here.
            edi = new EdiNoteDto
            {
                SupplierName = head["H_S_Namn"]?.InnerText,
                CustomerNumber = head["H_K_Identitet"]?.InnerText,
                Date = orderDate,
                Reference = head["H_K_KONTAKT_Namn"]?.InnerText,
                OrderMarking = head["H_REF_Projektnr"]?.InnerText,
                OrderNumber = head["H_Bekraftelsenr"]?.InnerText,
                Lines = lines.Select(line => CreateEdiLines(line))
            };

            return true;
        }

        private EdiNoteLineDto CreateEdiLines(XmlNode line)
        {
            // A missing element gives null through ?., which is replaced by 0 below.
            var quantity = line["R_Kvantitet"]?.InnerText.ParseCultureIndependentDecimal(0m);
            var priceBuy = line["R_Nettopris"]?.InnerText.ParseCultureIndependentDecimal(0m);

            priceBuy = priceBuy ?? 0;
            quantity = quantity ?? 0;

            var name1 = line["R_Beskrivning1"]?.InnerText;
            var name2 = line["R_Beskrivning2"]?.InnerText;
            var articleNo = line["R_Artikelnr_Saljarens"]?.InnerText;

            // Math.Abs turns a negative price positive, so -12.50 becomes 12.50. Name joins both
            // descriptions with a space and keeps a trailing space when the second one is missing.
            var dto = new EdiNoteLineDto
            {
                ArticleNo = articleNo,
                Name = name1 + " " + name2,
                PriceBuy = Math.Abs((decimal)priceBuy),
                Quantity = (decimal)quantity,
                Unit = line["R_Enhet"]?.InnerText
            };

            // The warning logs the values as parsed, before Math.Abs.
            if (dto.PriceBuy == 0 || dto.Quantity == 0)
            {
                _logger.LogWarning("Parsed value for Zenvatra is 0 indicating the value was not able to parse to decimal, ArticleNo {artNo} Quantity {quantity} PriceBuy {priceBuy}",
                    articleNo, quantity, priceBuy);
            }

            return dto;
        }

        /// <summary>
        /// Any exception from LoadXml becomes false, and doc is then not used.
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
