/*
 * Maps fi2actor_role to a class code string and a Fi2ClassScheme, both read from child elements by
 * their XML names.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName ="fi2actor_role")]
    public class Fi2ActorRole
    {
        [XmlElement(ElementName ="fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName ="fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
