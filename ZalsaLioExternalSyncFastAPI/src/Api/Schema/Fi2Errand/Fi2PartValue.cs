/*
 * Maps one coded value attached to a party: a text code, the scheme defining it, and the value as
 * text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2part_value")]
    public class Fi2PartValue
    {
        [XmlElement(ElementName = "fi2value_code")]
        public string Fi2ValueCode { get; set; }

        [XmlElement(ElementName = "fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }

        [XmlElement(ElementName = "fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
