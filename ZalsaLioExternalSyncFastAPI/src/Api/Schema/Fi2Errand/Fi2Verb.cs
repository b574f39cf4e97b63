/*
 * Verb half of a message task; its code and scheme are both declared as untyped object.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2verb")]
    public class Fi2Verb
    {
        [XmlElement(ElementName = "fi2class_code")]
        public object Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public object Fi2ClassScheme { get; set; }
    }
}
