/*
 * Wraps the order's identifier, a single fi2_id with its usage attribute.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_ids")]
    public class Fi2OrderIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public Fi2Id Fi2Id { get; set; }
    }
}
