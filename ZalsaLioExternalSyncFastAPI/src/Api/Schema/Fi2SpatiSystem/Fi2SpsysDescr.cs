/*
 * One description of a spatial system: lang and usage come from attributes and the description
 * itself from the element text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_descr")]
    public class Fi2SpsysDescr
    {
        [XmlAttribute(AttributeName ="lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
