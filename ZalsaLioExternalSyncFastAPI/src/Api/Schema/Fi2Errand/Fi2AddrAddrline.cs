/*
 * Maps one fi2addr_addrline element: its usage attribute and its text content, which is the
 * address line itself.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
