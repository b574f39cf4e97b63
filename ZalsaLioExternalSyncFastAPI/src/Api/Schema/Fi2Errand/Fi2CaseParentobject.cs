/*
 * Errand-side parent link, with the same mapping as the Fi2Case class and the parent item also
 * left as an untyped object.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
