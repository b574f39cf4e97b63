/*
 * A document description: the text as element content, with its language given in the lang
 * attribute.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2document_descr")]
	public class Fi2documentDescr
	{
		[XmlAttribute(AttributeName = "lang")]
		public string Lang { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
