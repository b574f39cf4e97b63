/*
 * Space counterpart of Fi2PropValue: a code, the Fi2ValueScheme it belongs to, and its value, with
 * code and value kept as raw strings.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_value")]
    public class Fi2SpaceValue
    {
        [XmlElement(ElementName = "fi2value_code")]
        public string Fi2ValueCode { get; set; }
        [XmlElement(ElementName ="fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
        [XmlElement(ElementName ="fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
