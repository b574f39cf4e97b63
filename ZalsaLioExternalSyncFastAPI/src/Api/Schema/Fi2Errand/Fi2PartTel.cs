/*
 * Maps one party phone number as text, with a usage attribute qualifying it.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2part_tel")]
    public class Fi2PartTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
