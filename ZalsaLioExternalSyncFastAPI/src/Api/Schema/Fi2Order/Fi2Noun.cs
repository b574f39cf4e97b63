/*
 * Maps fi2noun with both the class code and the scheme typed as object, so neither is bound to a
 * typed class.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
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
