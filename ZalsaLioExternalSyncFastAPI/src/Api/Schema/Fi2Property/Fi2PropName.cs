/*
 * Maps one fi2prop_name: language and usage come from attributes and the name itself from the
 * element text. Fi2Property keeps a list of these.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2prop_name")]
    public class Fi2PropName
    {
        [XmlAttribute(AttributeName ="lang")]
        public string Lang { get; set; }
        [XmlAttribute(AttributeName ="usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
