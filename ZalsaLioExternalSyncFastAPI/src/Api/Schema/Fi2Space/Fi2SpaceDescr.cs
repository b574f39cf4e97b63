/*
 * Maps fi2space_descr by its lang and usage attributes only; its text content has no member here.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_descr")]
    public class Fi2SpaceDescr
    {
        [XmlAttribute(AttributeName ="lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
    }
}
