/*
 * Holds the parent's id as a plain string, unlike the attributed Fi2Id class.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2parent_ids")]
    public class Fi2ParentIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public string Fi2Id { get; set; }
    }
}
