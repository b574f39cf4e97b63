/*
 * Maps one case class: a text code together with the scheme that defines it.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2case_class")]
    public class Fi2CaseClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
