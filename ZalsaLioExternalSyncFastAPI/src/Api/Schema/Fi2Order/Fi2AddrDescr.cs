/*
 * Maps fi2addr_descr in orders: the lang attribute gives the language and the element text gives
 * the address description.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2addr_descr")]
    public class Fi2AddrDescr
    {
        [XmlAttribute(AttributeName = "lang")]
        public string Lang { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
