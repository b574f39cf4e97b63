/*
 * The document's id as an int; a missing fi2_id element reads as 0.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2document_ids")]
    public class Fi2documentIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public int Fi2Id { get; set; }
    }
}
