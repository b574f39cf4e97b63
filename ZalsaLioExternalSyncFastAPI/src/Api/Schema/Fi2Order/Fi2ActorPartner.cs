/*
 * Maps a fi2actor_partner element for XmlSerializer. Each property is bound to a child element,
 * the id attribute, or the element's own text, matched by the names given in the attributes rather
 * than by the property names. Properties typed as List collect every repeated sibling element of
 * that name, with no wrapper element. Single-valued properties take one element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName ="fi2actor_partner")]
    public class Fi2ActorPartner
    {
        [XmlElement(ElementName = "fi2part_name")]
        public List<Fi2PartName> Fi2PartName { get; set; }
        [XmlElement(ElementName ="fi2part_fullname")]
        public string Fi2PartFullname { get; set; }
        [XmlElement(ElementName ="fi2part_reference")]
        public object Fi2PartReference { get; set; }
        [XmlElement(ElementName ="fi2part_orgidcode")]
        public string Fi2PartOrgidcode { get; set; }
        [XmlElement(ElementName ="fi2part_tel")]
        public List<Fi2PartTel> Fi2PartTel { get; set; }
        [XmlElement(ElementName ="fi2part_email")]
        public List<Fi2PartEmail> Fi2PartEmail { get; set; }
        [XmlElement(ElementName ="fi2part_web")]
        public string Fi2PartWeb { get; set; }
        [XmlElement(ElementName = "fi2part_address")]
        public List<Fi2PartAddress> Fi2PartAddress { get; set; }
        [XmlElement(ElementName ="fi2part_contact")]
        public Fi2PartContact Fi2PartContact { get; set; }
        /// <summary>
        /// Read from the id attribute of fi2actor_partner itself, not from a child element.
        /// </summary>
        [XmlAttribute(AttributeName ="id")]
        public string Id { get; set; }
        /// <summary>
        /// Catches text written directly inside fi2actor_partner, beside its child elements.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
        [XmlElement(ElementName = "fi2part_ids")]
        public Fi2PartIds Fi2PartIds { get; set; }
        [XmlElement(ElementName = "fi2part_class")]
        public List <Fi2PartClass> Fi2PartClass { get; set; }
        [XmlElement(ElementName ="fi2part_value")]
        public List<Fi2PartValue> Fi2PartValue { get; set; }
    }
}
