/*
 * Maps fi2prop_descr through its lang and usage attributes only; no member reads the element's
 * text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2prop_descr")]
    public class Fi2PropDescr
    {
        [XmlAttribute(AttributeName ="lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
    }
}
