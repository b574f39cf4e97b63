/*
 * Errand category; the code is an int, so empty or non-numeric code text makes deserialization
 * fail.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2case_category")]
    public class Fi2CaseCategory
    {
        [XmlElement(ElementName = "fi2class_code")]
        public int Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
