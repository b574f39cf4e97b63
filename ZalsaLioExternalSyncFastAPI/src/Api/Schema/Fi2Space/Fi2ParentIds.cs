/*
 * Reads fi2_id as a plain string, so only its text is kept and any attributes are dropped.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName = "fi2parent_ids")]
    public class Fi2ParentIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public string Fi2Id { get; set; }
    }
}
