/*
 * Maps a partner's contact person. The class, name parts and full name are read as text, phones
 * and emails as lists of repeated elements, and the address as one nested object.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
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
        /// <summary>
        /// Read as its own element, not built from the first, middle and last name parts.
        /// </summary>
        [XmlElement(ElementName = "fi2cont_fullname")]
        public string Fi2ContFullname { get; set; }
        [XmlElement(ElementName = "fi2cont_tel")]
        public List<Fi2ContTel> Fi2ContTel { get; set; }
        [XmlElement(ElementName = "fi2cont_email")]
        public List<Fi2ContEmail> Fi2ContEmail { get; set; }
        /// <summary>
        /// A single address, whose zipcode can be read either as text or as an int.
        /// </summary>
        [XmlElement(ElementName = "fi2cont_address")]
        public Fi2ContAddress Fi2ContAddress { get; set; }
        [XmlAttribute(AttributeName = "guid")]
        public string Guid { get; set; }
        /// <summary>
        /// Captures text written directly inside fi2part_contact, beside its child elements.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
