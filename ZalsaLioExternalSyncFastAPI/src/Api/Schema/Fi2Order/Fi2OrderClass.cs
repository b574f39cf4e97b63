/*
 * Maps fi2order_class: a string class code classifying the order and the scheme that defines it.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_class")]
    public class Fi2OrderClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
