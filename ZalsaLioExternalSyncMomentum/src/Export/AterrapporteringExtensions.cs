/*
 * Serializes a status report to an XML string.
 */
using System.Text;
using System.Xml.Serialization;
using System.IO;
using System.Xml;

namespace ZalsaLio.ExternalSync.Momentum.Export
{
    public static class AterrapporteringExtensions
    {
        public static string ToXml(this Aterrapportering aterrapportering)
        {
            var serializer = new XmlSerializer(aterrapportering.GetType());
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            // Mapping the empty prefix to the empty namespace keeps the xsi and xsd namespace
            // declarations off the root element.
            ns.Add("" ,"");
            using (var stringWriter = new Utf8StringWriter())
            {
                using (var xmlWriter = XmlWriter.Create(stringWriter))
                {
                    serializer.Serialize(xmlWriter, aterrapportering, ns);
                    return stringWriter.ToString();
                }
            }
        }
        
        /// <summary>
        /// XmlWriter copies the writer's Encoding into the XML declaration, so the declaration says
        /// utf-8 instead of StringWriter's utf-16.
        /// </summary>
        private class Utf8StringWriter : StringWriter
        {
            public override Encoding Encoding => Encoding.UTF8;
        }
    }
}
