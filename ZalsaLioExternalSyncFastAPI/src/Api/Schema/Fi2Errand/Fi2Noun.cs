/*
 * Noun half of a message task; code and scheme are both declared as object, so neither has a fixed
 * shape.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2noun")]
    public class Fi2Noun
    {
        [XmlElement(ElementName = "fi2class_code")]
        public object Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public object Fi2ClassScheme { get; set; }
    }
}
