/*
 * One fi2spsys_value entry: a code, the Fi2ValueScheme it is defined in, and the value itself,
 * kept as a raw string.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_value")]
    public class Fi2SpsysValue
    {
        [XmlElement(ElementName ="fi2value_code")]
        public string Fi2ValueCode { get; set; }
        [XmlElement(ElementName ="fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
        [XmlElement(ElementName ="fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
