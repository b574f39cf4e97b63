/*
 * Parent id read as the text of fi2_id; attributes on that element are not kept.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2parent_ids")]
    public class Fi2ParentIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public string Fi2Id { get; set; }
    }
}
