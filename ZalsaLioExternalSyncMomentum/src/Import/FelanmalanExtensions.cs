/*
 * Helpers on a parsed fault report: XML output and the import filter.
 */
using System;
using System.Xml.Serialization;
using System.IO;
using System.Xml;
using System.Linq;

namespace ZalsaLio.ExternalSync.Momentum.Import
{
    public static class FelanmalanExtensions
    {
        /// <summary>
        /// Unlike the export writer, this keeps the default namespace declarations and the utf-16
        /// declaration of a plain StringWriter.
        /// </summary>
        public static string ToXml(this Felanmalan felanmalan)
        {
            var serializer = new XmlSerializer(felanmalan.GetType());
            using (StringWriter stringWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(stringWriter))
                {
                    serializer.Serialize(xmlWriter, felanmalan);
                    return stringWriter.ToString();
                }
            }
        }

        /// <summary>
        /// Requires an order number and at least one row with status PÅG or REPBYT. ImportWorkorder
        /// moves files that fail this to the ignored folder.
        /// </summary>
        public static bool ShouldImport(this Felanmalan felanmalan)
        {
            var allowedStatusCodes = new[] { "PÅG", "REPBYT" };
            return !string.IsNullOrEmpty(felanmalan.OrderNr)
                   && felanmalan.Orderrad.Any(x => allowedStatusCodes.Contains(x.OrderstatusKod));
        }
    }
}
