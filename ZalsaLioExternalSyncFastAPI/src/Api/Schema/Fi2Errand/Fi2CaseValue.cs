/*
 * Maps one coded value: the code names the value, the scheme defines the code, and the value
 * itself is kept as text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2case_value")]
    public class Fi2CaseValue
    {
        [XmlElement(ElementName = "fi2value_code")]
        public string Fi2ValueCode { get; set; }

        [XmlElement(ElementName = "fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }

        [XmlElement(ElementName = "fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
