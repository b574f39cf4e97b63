/*
 * Maps one sender reference; the code and value are untyped objects, while the scheme uses the
 * typed value-scheme class.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2reference")]
    public class Fi2Reference
    {
        [XmlElement(ElementName = "fi2value_code")]
        public object Fi2ValueCode { get; set; }

        [XmlElement(ElementName = "fi2value_value")]
        public object Fi2ValueValue { get; set; }

        [XmlElement(ElementName = "fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
    }
}
