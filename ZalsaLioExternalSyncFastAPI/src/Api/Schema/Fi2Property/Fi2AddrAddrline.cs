/*
 * Maps fi2addr_addrline so the usage attribute goes to Usage and the element's text content goes
 * to Text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2addr_addrline")]
    public class Fi2AddrAddrline
    {
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
