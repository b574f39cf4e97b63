/*
 * A party's name as element text, with lang and usage attributes giving its language and role.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2part_name")]
	public class Fi2PartName
	{
		[XmlAttribute(AttributeName = "lang")]
		public string Lang { get; set; }
		[XmlAttribute(AttributeName = "usage")]
		public string Usage { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
