/*
 * Verb code and scheme are object-typed, so their XML content is kept without mapping onto strings
 * or schemes.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2verb")]
	public class Fi2Verb
	{
		[XmlElement(ElementName = "fi2class_code")]
		public object Fi2ClassCode { get; set; }
		[XmlElement(ElementName = "fi2class_scheme")]
		public object Fi2ClassScheme { get; set; }
	}

}
