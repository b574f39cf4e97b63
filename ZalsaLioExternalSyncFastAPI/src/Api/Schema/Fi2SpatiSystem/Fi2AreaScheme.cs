/*
 * Scheme for a Fi2SpsysArea code, held as id, name and url strings read from child elements. It is
 * a separate type from the Fi2Property copy.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2area_scheme")]
    public class Fi2AreaScheme
    {
        [XmlElement(ElementName ="fi2scheme_id")]
        public string Fi2SchemeId { get; set; }
        [XmlElement(ElementName ="fi2scheme_name")]
        public string Fi2SchemeName { get; set; }
        [XmlElement(ElementName ="fi2scheme_url")]
        public string Fi2SchemeUrl { get; set; }
    }
}
