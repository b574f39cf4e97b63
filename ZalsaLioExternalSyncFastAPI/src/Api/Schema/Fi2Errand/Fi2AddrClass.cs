/*
 * Maps fi2addr_class with an int class code, so non-numeric code text fails deserialization and a
 * missing code reads as 0.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2addr_class")]
    public class Fi2AddrClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public int Fi2ClassCode { get; set; }
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
