/*
 * Maps one fi2addr_addrline element of an order: the usage attribute plus the line's text content.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2addr_addrline")]
    public class Fi2AddrAddrline
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
