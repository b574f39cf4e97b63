/*
 * Area amount kept as raw text together with its unit attribute; callers parse the number and
 * interpret the unit.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2area_value")]
    public class Fi2AreaValue
    {
        [XmlAttribute(AttributeName ="unit")]
        public string Unit { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
