/*
 * Maps fi2order_notifier, pairing the notifying partner's details with its role element; either
 * stays null when its element is absent.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_notifier")]
    public class Fi2OrderNotifier
    {
        [XmlElement(ElementName = "fi2actor_partner")]
        public Fi2ActorPartner Fi2ActorPartner { get; set; }
        [XmlElement(ElementName = "fi2actor_role")]
        public Fi2ActorRole Fi2ActorRole { get; set; }
    }
}
