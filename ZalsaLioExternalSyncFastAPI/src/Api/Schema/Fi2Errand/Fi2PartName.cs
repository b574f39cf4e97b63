/*
 * Maps one party name, with lang and usage attributes so several names of one party can be told
 * apart.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
