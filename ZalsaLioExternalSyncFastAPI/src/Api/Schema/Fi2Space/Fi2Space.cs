/*
 * Maps one fi2space element: ids, class, values, name, description, usage classification and
 * parent object. Only the values repeat and become a list; the others are single objects.
 * Fi2SpaceResponse collects these under a fi2simplemessage root. The link to the containing object
 * is held as ids in Fi2SpaceParentobject, not as an object reference.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space", Namespace ="http://www.fi2.se/schemas/1.31")]
    public class Fi2Space
    {
        [XmlElement(ElementName = "fi2space_ids")]
        public Fi2SpaceIds Fi2SpaceIds { get; set; }
        [XmlElement(ElementName ="fi2space_class")]
        public Fi2SpaceClass Fi2SpaceClass { get; set; }
        [XmlElement(ElementName ="fi2space_value")]
        public List<Fi2SpaceValue> Fi2SpaceValue { get; set; }
        [XmlElement(ElementName ="fi2space_name")]
        public Fi2SpaceName Fi2SpaceName { get; set; }
        [XmlElement(ElementName ="fi2space_descr")]
        public Fi2SpaceDescr Fi2SpaceDescr { get; set; }
        [XmlElement(ElementName ="fi2space_usage")]
        public Fi2SpaceUsage Fi2SpaceUsage { get; set; }
        [XmlElement(ElementName ="fi2space_parentobject")]
        public Fi2SpaceParentobject Fi2SpaceParentobject { get; set; }
        [XmlAttribute(AttributeName ="id")]
        public string Id { get; set; }
    }
}
