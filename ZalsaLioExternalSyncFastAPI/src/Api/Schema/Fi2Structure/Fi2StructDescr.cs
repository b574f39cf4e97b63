/*
 * Maps a structure description element, holding only its lang and usage attributes.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2struct_descr")]
	public class Fi2StructDescr
	{
		[XmlAttribute(AttributeName = "lang")]
		public string Lang { get; set; }
		[XmlAttribute(AttributeName = "usage")]
		public string Usage { get; set; }
	}

}
