/*
 * Holds the parent's fi2_id as plain text, without the usage attribute that Fi2Id carries.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2parent_ids")]
    public class Fi2ParentIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public string Fi2Id { get; set; }
    }
}
