/*
 * Classifies a contact by a text code and the scheme that defines the code.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2contact_class")]
    public class Fi2ContactClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
