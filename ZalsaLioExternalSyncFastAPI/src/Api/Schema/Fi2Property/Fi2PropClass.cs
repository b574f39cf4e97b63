/*
 * Holds a property's classification as a raw code string plus the Fi2ClassScheme that defines that
 * code.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2prop_class")]
    public class Fi2PropClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
