/*
 * Maps fi2addr_descr: the lang attribute names the language and the element text holds the
 * description.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
