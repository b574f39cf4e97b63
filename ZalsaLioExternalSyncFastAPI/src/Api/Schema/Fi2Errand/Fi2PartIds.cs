/*
 * Collects every fi2_id element of a party into a list, each with its own usage.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2part_ids")]
    public class Fi2PartIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public List<Fi2Id> Fi2Id { get; set; }
    }
}
