/*
 * Class of a space, as a code string plus the Fi2ClassScheme from the Fi2Space namespace that
 * defines it.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_class")]
    public class Fi2SpaceClass
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
