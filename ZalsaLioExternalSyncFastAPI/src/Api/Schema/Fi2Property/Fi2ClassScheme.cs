/*
 * Describes the scheme behind a class code as id, name and url strings; its XmlRoot name only
 * applies when this class is read as the document root.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName = "fi2class_scheme")]
    public class Fi2ClassScheme
    {
        [XmlElement(ElementName ="fi2scheme_id")]
        public string Fi2SchemeId { get; set; }
        [XmlElement(ElementName ="fi2scheme_name")]
        public string Fi2SchemeName { get; set; }
        [XmlElement(ElementName = "fi2scheme_url")]
        public string Fi2SchemeUrl { get; set; }
    }
}
