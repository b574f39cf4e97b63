/*
 * Every fi2_id child is collected into the list, so a system can carry several identifiers.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_ids")]
    public class Fi2SpsysIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public List<Fi2Id> Fi2Id { get; set; }
    }
}
