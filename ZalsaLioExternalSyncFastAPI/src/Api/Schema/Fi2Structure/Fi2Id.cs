/*
 * Maps an fi2_id element: its usage attribute and its text content, which is the identifier
 * itself.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2_id")]
	public class Fi2Id
	{
		[XmlAttribute(AttributeName = "usage")]
		public string Usage { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
