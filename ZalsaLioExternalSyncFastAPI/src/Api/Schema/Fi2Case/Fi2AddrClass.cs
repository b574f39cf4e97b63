/*
 * Maps an address class; its code is read as an int, so empty or non-numeric code text makes
 * deserialization fail.
 */
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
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
