/*
 * An fi2_id element whose text is the identifier and whose usage attribute qualifies it.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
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
