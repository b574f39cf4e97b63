/*
 * Maps one fi2prop_value as a code, its value and the Fi2ValueScheme the code belongs to. The code
 * and the value stay raw strings, whatever the value holds.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2prop_value")]
    public class Fi2PropValue
    {
        [XmlElement(ElementName ="fi2value_code")]
        public string Fi2ValueCode { get; set; }
        [XmlElement(ElementName ="fi2value_value")]
        public string Fi2ValueValue { get; set; }
        [XmlElement(ElementName ="fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
    }
}
