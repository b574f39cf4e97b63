/*
 * Wraps the case's fi2_id element, whose usage attribute and text come from the Fi2Errand Fi2Id
 * class.
 */
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2case_ids")]
    public class Fi2CaseIds
    {
        [XmlElement(ElementName = "fi2_id")]
        public Fi2Id Fi2Id { get; set; }
    }
}
