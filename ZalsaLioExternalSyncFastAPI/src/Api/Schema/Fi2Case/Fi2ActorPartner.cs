/*
 * Holds one party in a case or errand, mapped from an fi2actor_partner element by XmlSerializer.
 * Repeatable children such as names, phones, emails, addresses, classes and values become lists.
 * Single children such as the contact and the ids become nested objects whose classes live in the
 * Fi2Errand namespace.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2actor_partner")]
    public class Fi2ActorPartner
    {
        [XmlElement(ElementName = "fi2part_name")]
        public List<Fi2PartName> Fi2PartName { get; set; }

        [XmlElement(ElementName = "fi2part_fullname")]
        public string Fi2PartFullname { get; set; }

        /// <summary>
        /// Declared as object, so no fixed shape is enforced and callers must check the runtime
        /// value before using it.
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

        [XmlAttribute(AttributeName = "id")]
        public string Id { get; set; }

        /// <summary>
        /// Catches any loose text written directly inside the element, beside its child elements.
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
