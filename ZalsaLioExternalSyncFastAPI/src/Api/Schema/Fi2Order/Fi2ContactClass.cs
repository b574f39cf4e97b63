/*
 * Maps fi2contact_class as a string class code plus the scheme that code is defined in.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2contact_class")]
    public class Fi2ContactClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
