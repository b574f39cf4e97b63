/*
 * Links a case to a parent object: the parent's id sits in fi2parent_ids, the item kind in the
 * fi2item attribute, and the item element is an untyped object.
 */
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2case_parentobject")]
    public class Fi2CaseParentobject
    {
        [XmlElement(ElementName = "fi2parent_ids")]
        public Fi2ParentIds Fi2ParentIds { get; set; }

        [XmlElement(ElementName = "fi2parent_item")]
        public object Fi2ParentItem { get; set; }

        [XmlAttribute(AttributeName = "fi2item")]
        public string Fi2Item { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
