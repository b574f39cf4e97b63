/*
 * Maps the fi2messageheader block of an fi2 message, with the sender and task types taken from the
 * errand schema.
 */
using System;
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema
{
	[XmlRoot(ElementName = "fi2messageheader")]
	public class Fi2messageheader
	{
		[XmlElement(ElementName = "fi2sender")]
		public Fi2Sender Fi2sender { get; set; }
		[XmlElement(ElementName = "fi2version")]
		public string Fi2version { get; set; }
		[XmlElement(ElementName = "fi2messageversion")]
		public string Fi2messageversion { get; set; }
		[XmlElement(ElementName = "fi2messageid")]
		public string Fi2messageid { get; set; }
		/// <summary>
		/// Must be xs:dateTime text; other formats make XmlSerializer throw.
		/// </summary>
		[XmlElement(ElementName = "fi2messagedate")]
		public DateTime Fi2messagedate { get; set; }
		/// <summary>
		/// Typed as object, so its content arrives as raw XML nodes.
		/// </summary>
		[XmlElement(ElementName = "fi2sessionidentity")]
		public object Fi2sessionidentity { get; set; }
		[XmlElement(ElementName = "fi2messagecount")]
		public int Fi2messagecount { get; set; }
		[XmlElement(ElementName = "fi2messagetask")]
		public Fi2Messagetask Fi2messagetask { get; set; }
		/// <summary>
		/// XmlSerializer accepts only true, false, 1 or 0 here.
		/// </summary>
		[XmlElement(ElementName = "fi2confirmation")]
		public bool Fi2confirmation { get; set; }
	}

}
