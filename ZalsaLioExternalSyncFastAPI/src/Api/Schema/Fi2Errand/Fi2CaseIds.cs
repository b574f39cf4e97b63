/*
 * Wraps the single fi2_id element identifying an errand.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2case_ids")]
    public class Fi2CaseIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public Fi2Id Fi2Id { get; set; }
    }
}
