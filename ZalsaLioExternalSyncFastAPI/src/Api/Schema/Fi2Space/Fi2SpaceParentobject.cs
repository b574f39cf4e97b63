/*
 * Points a space at its parent: the fi2item attribute is read as a string, and the parent's id
 * comes from fi2parent_ids.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_parentobject")]
    public class Fi2SpaceParentobject
    {
        [XmlElement(ElementName = "fi2parent_ids")]
        public Fi2ParentIds Fi2ParentIds { get; set; }
        [XmlAttribute(AttributeName ="fi2item")]
        public string Fi2Item { get; set; }
    }
}
