/*
 * Maps fi2order_contractor as a partner plus a role, the same shape used for the buyer and the
 * notifier.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_contractor")]
    public class Fi2OrderContractor
    {
        [XmlElement(ElementName = "fi2actor_partner")]
        public Fi2ActorPartner Fi2ActorPartner { get; set; }
        [XmlElement(ElementName = "fi2actor_role")]
        public Fi2ActorRole Fi2ActorRole { get; set; }
    }
}
