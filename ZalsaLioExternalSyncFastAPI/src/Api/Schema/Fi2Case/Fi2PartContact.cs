/*
 * A party's contact person: class, first, middle, last and full name, phone and email lists, one
 * address, a guid attribute and loose text. The name parts and the full name are separate fields,
 * and nothing here derives one from another. Each repeated fi2cont_tel or fi2cont_email element
 * becomes one list entry, in document order.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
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
		/// <summary>
		/// Only one fi2cont_address is mapped; its zipcode can also be read as a number through
		/// Fi2ContAddress.
		/// </summary>
		[XmlElement(ElementName = "fi2cont_address")]
		public Fi2ContAddress Fi2ContAddress { get; set; }
		[XmlAttribute(AttributeName = "guid")]
		public string Guid { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
