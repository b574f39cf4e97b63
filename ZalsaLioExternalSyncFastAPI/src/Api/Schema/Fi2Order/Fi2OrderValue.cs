/*
 * One order value as code, scheme and value, all read as text, so numeric or dated values are left
 * for the caller to parse.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_value")]
    public class Fi2OrderValue
    {
        [XmlElement(ElementName = "fi2value_code")]
        public string Fi2ValueCode { get; set; }
        [XmlElement(ElementName = "fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
        [XmlElement(ElementName = "fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
