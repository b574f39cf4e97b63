/*
 * Pairs the party who reported a case with that party's role, both mapped from child elements.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2case_notifier")]
    public class Fi2CaseNotifier
    {
        [XmlElement(ElementName = "fi2actor_partner")]
        public Fi2ActorPartner Fi2ActorPartner { get; set; }

        [XmlElement(ElementName = "fi2actor_role")]
        public Fi2ActorRole Fi2ActorRole { get; set; }
    }
}
