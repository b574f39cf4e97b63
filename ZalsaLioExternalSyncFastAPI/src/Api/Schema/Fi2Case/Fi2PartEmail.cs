/*
 * An fi2part_email element: the address as text, with a usage attribute alongside.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2part_email")]
	public class Fi2PartEmail
	{
		[XmlAttribute(AttributeName = "usage")]
		public string Usage { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
