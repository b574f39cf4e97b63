/*
 * XML shape of an fi2case_value element: a value code, the scheme that code belongs to, and the
 * value text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2case_value")]
	public class Fi2CaseValue
	{
		[XmlElement(ElementName = "fi2value_code")]
		public string Fi2ValueCode { get; set; }
		[XmlElement(ElementName = "fi2value_scheme")]
		public Fi2ValueScheme Fi2ValueScheme { get; set; }
		[XmlElement(ElementName = "fi2value_value")]
		public string Fi2ValueValue { get; set; }
	}

}
