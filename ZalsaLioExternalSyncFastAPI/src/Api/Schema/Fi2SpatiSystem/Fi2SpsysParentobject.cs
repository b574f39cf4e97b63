/*
 * Link from a spatial system to its parent: the fi2item attribute as a string and the parent's id
 * through Fi2ParentIds.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_parentobject")]
    public class Fi2SpsysParentobject
    {
        [XmlElement(ElementName ="fi2parent_ids")]
        public Fi2ParentIds Fi2ParentIds { get; set; }
        [XmlAttribute(AttributeName ="fi2item")]
        public string Fi2Item { get; set; }
    }
}
