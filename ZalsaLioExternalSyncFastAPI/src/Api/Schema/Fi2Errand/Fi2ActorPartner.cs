/*
 * Maps a fi2actor_partner element of an errand response. Names, phones, emails, addresses, classes
 * and values arrive as repeated sibling elements and are collected into lists, while single
 * elements bind to strings or nested objects.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2actor_partner")]
    public class Fi2ActorPartner
    {
        [XmlElement(ElementName = "fi2part_name")]
        public List<Fi2PartName> Fi2PartName { get; set; }
        [XmlElement(ElementName = "fi2part_fullname")]
        public string Fi2PartFullname { get; set; }
        /// <summary>
        /// Typed as object, so the reference element's content is not bound to a typed class and
        /// callers must inspect the runtime value.
        /// </summary>
        [XmlElement(ElementName = "fi2part_reference")]
        public object Fi2PartReference { get; set; }
        [XmlElement(ElementName = "fi2part_orgidcode")]
        public string Fi2PartOrgidcode { get; set; }
        [XmlElement(ElementName = "fi2part_tel")]
        public List<Fi2PartTel> Fi2PartTel { get; set; }
        [XmlElement(ElementName = "fi2part_email")]
        public List<Fi2PartEmail> Fi2PartEmail { get; set; }
        [XmlElement(ElementName = "fi2part_web")]
        public string Fi2PartWeb { get; set; }
        [XmlElement(ElementName = "fi2part_address")]
        public List<Fi2PartAddress> Fi2PartAddress { get; set; }
        [XmlElement(ElementName = "fi2part_contact")]
        public Fi2PartContact Fi2PartContact { get; set; }
        /// <summary>
        /// Read from the id attribute of fi2actor_partner itself, not from the fi2part_ids
        /// children.
        /// </summary>
        [XmlAttribute(AttributeName = "id")]
        public string Id { get; set; }
        /// <summary>
        /// Picks up any text written directly inside fi2actor_partner, beside its child elements.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
        [XmlElement(ElementName = "fi2part_ids")]
        public Fi2PartIds Fi2PartIds { get; set; }
        [XmlElement(ElementName = "fi2part_class")]
        public List<Fi2PartClass> Fi2PartClass { get; set; }
        [XmlElement(ElementName = "fi2part_value")]
        public List<Fi2PartValue> Fi2PartValue { get; set; }
    }
}
