/*
 * Maps a contact person within a party: a contact class; first, middle, last and full names as
 * separate strings; lists of phones and emails; and one address. The full name is its own element,
 * not built from the parts, so the two can disagree.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2part_contact")]
    public class Fi2PartContact
    {
        [XmlElement(ElementName = "fi2contact_class")]
        public Fi2ContactClass Fi2ContactClass { get; set; }

        [XmlElement(ElementName = "fi2cont_fname")]
        public string Fi2ContFname { get; set; }

        [XmlElement(ElementName = "fi2cont_mname")]
        public string Fi2ContMname { get; set; }

        [XmlElement(ElementName = "fi2cont_lname")]
        public string Fi2ContLname { get; set; }

        [XmlElement(ElementName = "fi2cont_fullname")]
        public string Fi2ContFullname { get; set; }

        [XmlElement(ElementName = "fi2cont_tel")]
        public List<Fi2ContTel> Fi2ContTel { get; set; }

        [XmlElement(ElementName = "fi2cont_email")]
        public List<Fi2ContEmail> Fi2ContEmail { get; set; }

        [XmlElement(ElementName = "fi2cont_address")]
        public Fi2ContAddress Fi2ContAddress { get; set; }

        [XmlAttribute(AttributeName = "guid")]
        public string Guid { get; set; }

        /// <summary>
        /// Catches loose text written directly inside the contact element.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
