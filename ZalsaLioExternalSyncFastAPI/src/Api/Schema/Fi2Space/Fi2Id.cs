/*
 * Space identifier: usage comes from the attribute and the identifier value from the element text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2_id")]
    public class Fi2Id
    {
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
