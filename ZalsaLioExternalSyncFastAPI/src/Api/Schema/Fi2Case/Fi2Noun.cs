/*
 * Code and scheme are typed as object, so the serializer keeps their content untyped instead of
 * mapping it onto strings or schemes.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2noun")]
	public class Fi2Noun
	{
		[XmlElement(ElementName = "fi2class_code")]
		public object Fi2ClassCode { get; set; }
		[XmlElement(ElementName = "fi2class_scheme")]
		public object Fi2ClassScheme { get; set; }
	}

}
