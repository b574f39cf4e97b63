/*
 * One order description: the lang and usage attributes tell which language and purpose the element
 * text serves.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_descr")]
    public class Fi2OrderDescr
    {
        [XmlAttribute(AttributeName = "lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
