/*
 * Wraps a single Fi2Id for the space, which carries a usage attribute and text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_ids")]
    public class Fi2SpaceIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public Fi2Id Fi2Id { get; set; }
    }
}
