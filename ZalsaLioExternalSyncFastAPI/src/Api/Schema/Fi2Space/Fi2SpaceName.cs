/*
 * Only the lang and usage attributes of fi2space_name are mapped; no member takes the element's
 * text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_name")]
    public class Fi2SpaceName
    {
        [XmlAttribute(AttributeName ="lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
    }
}
