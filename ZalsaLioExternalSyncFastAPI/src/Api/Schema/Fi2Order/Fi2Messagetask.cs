/*
 * Pairs the verb and the noun of a fi2messagetask, each mapped from its own child element.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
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
