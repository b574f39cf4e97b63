/*
 * Ties the buyer's partner details to the role it plays, each taken from its own child element.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_buyer")]
    public class Fi2OrderBuyer
    {
        [XmlElement(ElementName = "fi2actor_partner")]
        public Fi2ActorPartner Fi2ActorPartner { get; set; }
        [XmlElement(ElementName = "fi2actor_role")]
        public Fi2ActorRole Fi2ActorRole { get; set; }
    }
}
