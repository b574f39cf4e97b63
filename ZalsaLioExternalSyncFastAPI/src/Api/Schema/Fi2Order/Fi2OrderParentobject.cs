/*
 * Links an order to a parent object through ids, a fi2item attribute and free text. The parent
 * item is typed object, so its content stays untyped.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_parentobject")]
    public class Fi2OrderParentobject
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
