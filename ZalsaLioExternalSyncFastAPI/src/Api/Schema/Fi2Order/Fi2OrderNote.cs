/*
 * One order note as a code, its value scheme and the value, all as text; this is the same
 * three-part shape as order and partner values.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_note")]
    public class Fi2OrderNote
    {
        [XmlElement(ElementName = "fi2value_code")]
        public string Fi2ValueCode { get; set; }
        [XmlElement(ElementName = "fi2value_scheme")]
        public Fi2ValueScheme Fi2ValueScheme { get; set; }
        [XmlElement(ElementName = "fi2value_value")]
        public string Fi2ValueValue { get; set; }
    }
}
