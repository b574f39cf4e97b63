/*
 * A sender reference. Its code and value are object-typed and stay untyped after deserialization,
 * while the scheme maps to Fi2ValueScheme.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2reference")]
	public class Fi2Reference
	{
		[XmlElement(ElementName = "fi2value_code")]
		public object Fi2ValueCode { get; set; }
		[XmlElement(ElementName = "fi2value_value")]
		public object Fi2ValueValue { get; set; }
		[XmlElement(ElementName = "fi2value_scheme")]
		public Fi2ValueScheme Fi2ValueScheme { get; set; }
	}

}
