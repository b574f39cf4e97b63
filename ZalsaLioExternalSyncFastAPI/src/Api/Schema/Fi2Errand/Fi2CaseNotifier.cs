/*
 * Errand notifier: takes the partner and role classes from the Fi2Case namespace, so both document
 * kinds share one party shape.
 */
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
