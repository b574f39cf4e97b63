/*
 * One partner name; the lang and usage attributes distinguish the several fi2part_name entries a
 * partner can carry.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2part_name")]
    public class Fi2PartName
    {
        [XmlAttribute(AttributeName = "lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
