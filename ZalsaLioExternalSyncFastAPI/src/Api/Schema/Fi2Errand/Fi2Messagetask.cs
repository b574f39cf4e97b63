/*
 * Pairs a verb element and a noun element, each holding an untyped class code and scheme.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2messagetask")]
    public class Fi2Messagetask
    {
        [XmlElement(ElementName = "fi2verb")]
        public Fi2Verb Fi2Verb { get; set; }

        [XmlElement(ElementName = "fi2noun")]
        public Fi2Noun Fi2Noun { get; set; }
    }
}
