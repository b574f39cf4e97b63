/*
 * Address class for Fi2SpsysAddress: a code string and the Fi2ClassScheme of the Fi2SpatiSystem
 * namespace.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2addr_class")]
    public class Fi2AddrClass
    {
        [XmlElement(ElementName ="fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName ="fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
