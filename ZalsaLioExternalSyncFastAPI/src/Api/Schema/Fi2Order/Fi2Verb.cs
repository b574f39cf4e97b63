/*
 * Maps fi2verb like Fi2Noun, with the class code and the scheme both typed object and not bound to
 * a class.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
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
