/*
 * XML shape of an fi2part_value element: a value code, its scheme, and the value text itself.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2part_value")]
	public class Fi2PartValue
	{
		[XmlElement(ElementName = "fi2value_code")]
		public string Fi2ValueCode { get; set; }
		[XmlElement(ElementName = "fi2value_scheme")]
		public Fi2ValueScheme Fi2ValueScheme { get; set; }
		[XmlElement(ElementName = "fi2value_value")]
		public string Fi2ValueValue { get; set; }
	}

}
