/*
 * Maps an fi2actor_role element: the role code is kept as plain text and paired with the scheme
 * that gives the code its meaning.
 */
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2actor_role")]
    public class Fi2ActorRole
    {
        [XmlElement(ElementName = "fi2class_code")]
        public string Fi2ClassCode { get; set; }

        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
