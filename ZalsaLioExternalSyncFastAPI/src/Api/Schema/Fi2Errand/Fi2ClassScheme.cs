/*
 * Describes the scheme behind a class code by id and url; the name is declared as object, so its
 * shape is not fixed.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2class_scheme")]
    public class Fi2ClassScheme
    {
        [XmlElement(ElementName = "fi2scheme_id")]
        public string Fi2SchemeId { get; set; }

        [XmlElement(ElementName = "fi2scheme_name")]
        public object Fi2SchemeName { get; set; }

        [XmlElement(ElementName = "fi2scheme_url")]
        public string Fi2SchemeUrl { get; set; }
    }
}
