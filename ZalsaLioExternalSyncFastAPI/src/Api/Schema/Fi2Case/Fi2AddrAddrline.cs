/*
 * Maps one address line, with its usage attribute and the line text as element content.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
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
