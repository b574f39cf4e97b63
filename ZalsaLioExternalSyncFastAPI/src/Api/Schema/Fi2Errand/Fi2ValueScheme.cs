/*
 * Describes the scheme behind a value code by id, name and url; unlike the class scheme, the name
 * here is a string.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2value_scheme")]
    public class Fi2ValueScheme
    {
        [XmlElement(ElementName = "fi2scheme_id")]
        public string Fi2SchemeId { get; set; }

        [XmlElement(ElementName = "fi2scheme_name")]
        public string Fi2SchemeName { get; set; }

        [XmlElement(ElementName = "fi2scheme_url")]
        public string Fi2SchemeUrl { get; set; }
    }
}
